namespace Callerel.DataBatcherModuleItf
{
	/// <summary>
	///		Encapsulates a module configuration.
	/// </summary>
	/// <seealso cref="IModuleRuntime"/>
	public interface IModuleConfig : IModuleIdentity
	{

		/// <summary>
		///		Gets a value indicating whether the module supports step-specific configuration.
		///		This flag determines whether the build designer provides a configure button for
		///		the step.
		/// </summary>
		/// <value>
		///		A value indicating whether the module supports step-specific configuration.
		/// </value>
		bool SupportsStepConfiguration
		{
			// When this is false, the designer offers no configure button for the step, so
			// ShowStepConfiguration is not reached from it.
			get;
		}

		/// <summary>
		///		Gets a value indicating whether the module supports static configuration.
		///		This flag determines whether the Modules|Configure menu item is enabled.
		/// </summary>
		/// <value>
		///		A value indicating whether the module supports static configuration.
		/// </value>
		bool SupportsStaticConfiguration
		{
			get;
		}
		
		/// <summary>
		///		Gets a value indicating whether the module supports an about box.
		///		This flag determines whether the Modules|AboutBox menu item is enabled.
		/// </summary>
		/// <value>
		///		A value indicating whether the module supports an about box.
		/// </value>
		bool SupportsAboutBox
		{
			get;
		}

		/// <summary>
		///		Gets the resource name where a 32x32 icon bitmap is stored.  The icon
		///		must be a GIF or bitmap (.bmp) that has a transparent background.
		/// </summary>
		/// <value>
		///		The resource name where a 32x32 icon bitmap is stored.
		/// </value>
		string Icon32ResourceName
		{
			// The icon needs a transparent background because the designer draws it over its own
			// surfaces.
			get;
		}

		/// <summary>
		///		Gets the resource name where a 16x16 icon bitmap is stored.  The icon
		///		must be a GIF or bitmap (.bmp) that has a transparent background.
		/// </summary>
		/// <value>
		///		The resource name where a 16x16 icon bitmap is stored.
		/// </value>
		string Icon16ResourceName
		{
			get;
		}

		/// <summary>
		///		The user has clicked on the configure button for the step.
		///		Display the configuration dialog.  The module should save and verify
		///		the new configuration if the user taps the OK button, else it should
		///		do nothing if the user taps the cancel button.
		/// </summary>
		/// <param name="configXml">
		///		The step configuration.
		/// </param>
		/// <param name="stepName">
		///		Name of the step.
		/// </param>
		/// <param name="stepNumber">
		///		Step number, starting at one for the first step.
		/// </param>
		/// <param name="services">
		///		Builder services provided to the module.
		/// </param>
		/// <returns>
		///		The new step configuration, if it has changed, else null.
		/// </returns>
		string ShowStepConfiguration(
			string configXml,
			string stepName,
			int stepNumber,
			IModuleConfigServices services);
			
		/// <summary>
		///		Determines whether the step configuration contains the specified text fragment.
		/// </summary>
		/// <param name="searchText">
		///		The text to search for.
		/// </param>
		/// <param name="configXml">
		///		The step configuration to search.
		/// </param>
		/// <param name="services">
		///		Builder services provided to the module.
		/// </param>
		/// <returns>
		///		True if a match is found, else false.
		/// </returns>
		bool FindInStepConfiguration(
			string searchText,
			string configXml,
			IModuleConfigServices services);
		
		/// <summary>
		///		The user has selected the Configure menu item.
		///		Display the module static configuration dialog.
		/// </summary>
		/// <param name="services">
		///		Builder services provided to the module.
		/// </param>
		void ShowStaticConfiguration(IModuleConfigServices services);
		
		/// <summary>
		///		The user has selected the AboutBox menu item.
		///		Display the module about box dialog.
		/// </summary>
		/// <param name="services">
		///		Builder services provided to the module.
		/// </param>
		void ShowAboutBox(IModuleConfigServices services);
			
		/// <summary>
		///		Disposes of the object.
		/// </summary>
		void Dispose();
	}
}
