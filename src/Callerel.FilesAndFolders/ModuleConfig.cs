/*
 * Configuration side of the module. It reports that per-step setup and an About box are offered
 * but static setup is not, runs the step dialog to turn one configuration XML into another, and
 * searches a step's XML for text. Each dialog is disposed in a finally block. The search turns any
 * failure into a plain "not found".
 */
using System;
using System.Windows.Forms;
using Callerel.DataBatcherModuleItf;

namespace Callerel.FilesAndFolders
{
	internal class ModuleConfig : Module, IModuleConfig
	{
		// ---------------------------------------------------------------
		#region Implementation of IModuleConfig interface

		public bool SupportsStepConfiguration
		{
			get
			{
				return true;
			}
		}

		public bool SupportsStaticConfiguration
		{
			get
			{
				return false;
			}
		}

		public bool SupportsAboutBox
		{
			get
			{
				return true;
			}
		}

		public string Icon32ResourceName
		{
			get
			{
				return "Callerel.FilesAndFolders.FilesAndFolders_Icon32.gif";
			}
		}

		public string Icon16ResourceName
		{
			get
			{
				return "Callerel.FilesAndFolders.FilesAndFolders_Icon16.gif";
			}
		}

		public string ShowStepConfiguration(string configXml, string stepName, int stepNumber, IModuleConfigServices services)
		{
			ConfigDlg dlg = null;
			try
			{
				dlg = new ConfigDlg();
				dlg.SetData(configXml, stepName, stepNumber, services);
				DialogResult result = dlg.ShowDialog();
				// Any result but OK returns null instead of the XML that was passed in.
				if (result != DialogResult.OK)
				{
					return null;
				}
				string newConfigXml;
				// GetData is read only after OK; the dialog is still usable here because disposal
				// waits for the finally block.
				dlg.GetData(out newConfigXml);
				return newConfigXml;
			}
			finally
			{
				if (dlg != null)
				{
					dlg.Dispose();
				}
			}
		}

		public bool FindInStepConfiguration(string searchText, string configXml, IModuleConfigServices services)
		{
			try
			{
				// A null or empty search text matches nothing, and the XML is not parsed.
				if (searchText == null || searchText.Length == 0)
				{
					return false;
				}

				// Create a new configuration object and initialize it with the XML.
				Actions cfg = new Actions();
				cfg.Load(configXml);

				// Now, let each Action object search itself.
				foreach (Action action in cfg)
				{
					// Stops at the first action that reports a match.
					if (action.Find(searchText))
					{
						return true;
					}
				}

				// Didn't find anything.
				return false;
			}
			catch (Exception)
			{
				// Treat any exception as a failure to find.
				return false;
			}
		}

		public void ShowStaticConfiguration(IModuleConfigServices services)
		{
			MessageBox.Show("files and folders static config");
		}

		public void ShowAboutBox(IModuleConfigServices services)
		{
			AboutDlg dlg = null;
			try
			{
				dlg = new AboutDlg();
				dlg.SetData(Version);
				dlg.ShowDialog();
			}
			finally
			{
				if (dlg != null)
				{
					dlg.Dispose();
				}
			}
		}

		public void Dispose()
		{
		}

		#endregion
	}
}
