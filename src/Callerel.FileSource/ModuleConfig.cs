using System;
using System.Windows.Forms;
using Callerel.DataBatcherModuleItf;

namespace Callerel.FileSource
{
#region ModuleConfig (interface implementation)
	/// <summary>
	/// Configuration methods for this module.
	/// </summary>
	internal class ModuleConfig : Module, IModuleConfig
	{
		/// <summary>
		/// Constructor.
		/// </summary>
		public ModuleConfig()
		{
		}

		/// <summary>
		/// Indicates whether step config is supported by this module.
		/// </summary>
		public bool SupportsStepConfiguration
		{
			get{ return true; }
		}
		
		/// <summary>
		/// Indicates whether static config is supported by this module.
		/// </summary>
		public bool SupportsStaticConfiguration
		{
			// False, so the host is not expected to call ShowStaticConfiguration; that method only
			// shows a placeholder message.
			get{ return false; }
		}
		
		/// <summary>
		/// Indicates whether an about dialog is supported by this module.
		/// </summary>
		public bool SupportsAboutBox
		{
			get{ return true; }
		}
		
		/// <summary>
		/// The name of the 32x32 icon resource. Can be empty. Gif format is preferred because
		/// the background will be replaced with the appropriate color at runtime depending
		/// on the user interface style.
		/// </summary>
		public string Icon32ResourceName
		{
			get{ return "Callerel.FileSource.FileSource_Icon32.gif"; }
		}
		
		/// <summary>
		/// The name of the 16x16 icon resource. Can be empty. Gif format is preferred because
		/// the background will be replaced with the appropriate color at runtime depending
		/// on the user interface style.
		/// </summary>
		public string Icon16ResourceName
		{
			get{ return "Callerel.FileSource.FileSource_Icon16.gif"; }
		}
		
		/// <summary>
		/// Opens the step configuration dialog.
		/// </summary>
		/// <param name="configXml">the module configuration xml.</param>
		/// <param name="stepName">the step name.</param>
		/// <param name="stepNumber">the step number in the job.</param>
		/// <param name="services">auxillary interfaces supported by DataBatcher.</param>
		/// <returns>the new module configuration xml or null if the user cancels the changes.</returns>
		public string ShowStepConfiguration(string configXml, 
													 string stepName, 
													 int stepNumber, 
													 IModuleConfigServices services)
		{
			ConfigDlg dlg = null;
			
			try
			{
				dlg = new ConfigDlg();
			
				dlg.SetData(configXml, stepName, stepNumber, services);
			
				// Modal: this call blocks until the dialog closes.
				DialogResult result = dlg.ShowDialog();

				// Any result but OK, including closing the window, counts as cancel and yields
				// null, which the host reads as "no change".
				if( result != DialogResult.OK )
				{
					return null;
				}
				
				string newConfigXml;
				// Read only after OK, so edits from a cancelled dialog never reach the host.
				dlg.GetData(out newConfigXml);
				return newConfigXml;
			}
 		
			finally
			{
				// dlg stays null if the ConfigDlg constructor throws, so the check avoids a
				// NullReferenceException in finally.
				if( dlg != null )
				{
					dlg.Dispose();
				}
			}
		}

		/// <summary>
		/// Finds the given string in step config xml.
		/// </summary>
		/// <param name="searchText">the non-empty string to search for (case insensitive).</param>
		/// <param name="configXml">the module configuration xml.</param>
		/// <param name="services">auxillary interfaces supported by DataBatcher.</param>
		/// <returns>true if the string is found, false otherwise.</returns>
		public bool FindInStepConfiguration(string searchText, string configXml, IModuleConfigServices services)
		{
			try
			{
				// empty strings always return false.
				if( searchText == null || searchText.Length == 0 )
				{
					return false;
				}

				Sources sources = new Sources();
				sources.Load(configXml);
				// Stops at the first source that matches; the rest are not searched.
				foreach( Source src in sources )
				{
					if( src.Find(searchText) )
					{
						return true;
					}
				}	
				
				return false;
			}
			
			catch(Exception)
			{
				// Unreadable or invalid config XML is treated as "not found" instead of reaching
				// the host as an error.
				return false;
			}
		}			

		/// <summary>
		/// Opens the static configuration dialog.
		/// </summary>
		/// <param name="services">auxillary interfaces supported by DataBatcher.</param>
		public void ShowStaticConfiguration(IModuleConfigServices services)
		{
			MessageBox.Show("file source static config");
		}
		
		/// <summary>
		/// Opens the about box.
		/// </summary>
		/// <param name="services">auxillary interfaces supported by DataBatcher.</param>
		public void ShowAboutBox(IModuleConfigServices services)
		{
			AboutDlg dlg = null;
			
			try
			{
				dlg = new AboutDlg();
				// Passes the module's own Version, so the about box always shows what Module
				// reports.
				dlg.SetData(Version);
				dlg.ShowDialog();
			}
 		
			finally
			{
				if( dlg != null )
				{
					dlg.Dispose();
				}
			}
		}
		
		/// <summary>
		/// Disposes this object.
		/// </summary>
		public void Dispose()
		{
		}
	}
#endregion
}
