namespace Callerel.DataBatcherModuleItf
{
	using System;
	using System.Security.Permissions;

	/// <summary>
	/// Represents a ModuleConfig object in a remote AppDomain.
	/// </summary>
	internal class ModuleConfigProxy : MarshalByRefObject, IModuleConfig, IModuleIdentity
	{
		/// <summary>
		/// The wrapped plugin object; every member forwards to it with no checks, so a null here
		/// makes each call throw.
		/// </summary>
		IModuleConfig       m_imc;

		/// <summary>
		/// Initializes the ModuleConfigProxy object.
		/// </summary>
		public ModuleConfigProxy(IModuleConfig imc)
		{
			m_imc = imc;
		}

		/// <summary>
		/// Keeps the remote object alive indefinitely.
		/// </summary>
		[SecurityPermission(SecurityAction.Demand, Flags=SecurityPermissionFlag.Infrastructure)]
		public override object InitializeLifetimeService()
		{
			// No lease expiry, so the proxy stays reachable from the other domain for as long as
			// the caller holds it.
			return null;
		}

		#region IModuleIdentity members

		/// <summary>
		/// Returns the assigned unique identifier for the module.
		/// </summary>
		public Guid Id
		{
			get
			{
				return m_imc.Id;
			}
		}
		
		/// <summary>
		/// Returns the version number for the module.
		/// </summary>
		public Version Version
		{
			get
			{
				return m_imc.Version;
			}
		}

		/// <summary>
		/// Returns the user-friendly name of the module.
		/// </summary>
		public string Name
		{
			get
			{
				return m_imc.Name;
			}
		}
		
		/// <summary>
		/// Returns a longer, user-friendly description of the module's purpose.
		/// </summary>
		public string Description
		{
			get
			{
				return m_imc.Description;
			}
		}

		#endregion

		#region IModuleConfig members

		/// <summary>
		/// Returns true if the module exposes a Step Configuration dialog box.
		/// </summary>
		public bool SupportsStepConfiguration
		{
			get
			{
				return m_imc.SupportsStepConfiguration;
			}
		}
		
		/// <summary>
		/// Returns true if the module exposes a Static Configuration dialog box.
		/// </summary>
		public bool SupportsStaticConfiguration
		{
			get
			{
				return m_imc.SupportsStaticConfiguration;
			}
		}

		/// <summary>
		/// Returns true if the module exposes an About box.
		/// </summary>
		public bool SupportsAboutBox
		{
			get
			{
				return m_imc.SupportsAboutBox;
			}
		}

		/// <summary>
		/// Returns the embedded identifier for the 32x32-pixel module icon.
		/// </summary>
		public string Icon32ResourceName
		{
			get
			{
				return m_imc.Icon32ResourceName;
			}
		}

		/// <summary>
		/// Returns the embedded identifier for the 16x16-pixel module icon.
		/// </summary>
		public string Icon16ResourceName
		{
			get
			{
				return m_imc.Icon16ResourceName;
			}
		}
		
		/// <summary>
		/// Invokes the plugin module's Step Configuration dialog box.
		/// </summary>
		public string ShowStepConfiguration(string configXml, string stepName, int stepNumber, IModuleConfigServices services)
		{
			// Returns whatever the plugin returns; the configuration XML and services object are
			// passed through untouched.
			return m_imc.ShowStepConfiguration(configXml, stepName, stepNumber, services);
		}

		/// <summary>
		/// Invokes the plugin module's Step Configuration generic find method.
		/// </summary>
		public bool FindInStepConfiguration(string searchText, string configXml, IModuleConfigServices services)
		{
			return m_imc.FindInStepConfiguration(searchText, configXml, services);
		}

		/// <summary>
		/// Invokes the plugin module's Static Configuration dialog box.
		/// </summary>
		public void ShowStaticConfiguration(IModuleConfigServices services)
		{
			m_imc.ShowStaticConfiguration(services);
		}

		/// <summary>
		/// Invokes the plugin module's About box.
		/// </summary>
		public void ShowAboutBox(IModuleConfigServices services)
		{
			m_imc.ShowAboutBox(services);
		}

		#endregion

		/// <summary>
		/// Cleans up resources.
		/// </summary>
		public void Dispose()
		{
			// Disposes the wrapped plugin object; the proxy itself stays reachable until the
			// caller drops it.
			m_imc.Dispose();
		}
	}
}
