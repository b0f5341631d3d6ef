/*
 * Describes a batch-file module to its host: the abstract Module supplies fixed identity values,
 * and ModuleConfig adds capability flags, icon resource names and the dialogs the host opens. Step
 * settings travel as an XML string: the host passes in the current XML, and ShowStepConfiguration
 * hands back edited XML, or null if the user cancels. Search parses that same XML through
 * StepConfigSettings.
 */
using System;
using System.Windows.Forms;

using Callerel.DataBatcherModuleItf;


namespace Callerel.BatchFile
{
	/////////////////////////////////////////////////////////////////
	//	Module class

	internal abstract class Module : IModuleIdentity
	{

		#region IModuleIdentity interface methods

		public Guid Id
		{
			// Each call builds a new Guid from the same constant text, so every instance reports
			// the same identity.
			get { return new Guid("704D8542-065F-4367-A5D4-CE9D767C6B13"); }
		}

		public Version Version
		{
			get { return new Version(1, 0, 0, 0); }
		}

		public string Name
		{
			get { return "Batch File"; }
		}

		public string Description
		{
			get { return "Runs a batch file (.bat, .cmd) using the command interpreter (Cmd.exe)."; }
		}

		#endregion		// IModuleIdentity interface methods

	}	// end class Module


	/////////////////////////////////////////////////////////////////
	//	ModuleConfig class

	internal class ModuleConfig : Module, IModuleConfig
	{

		#region Constructors

		public ModuleConfig()
		{
		}

		#endregion		// Constructors


		#region IModuleConfig interface methods

		public bool SupportsStepConfiguration
		{
			// These flags tell the host which of the Show methods below it may offer.
			get { return true; }
		}

		public bool SupportsStaticConfiguration
		{
			get { return false; }
		}

		public bool SupportsAboutBox
		{
			get { return true; }
		}

		public string Icon32ResourceName
		{
			// Names are in embedded-resource form, namespace-qualified before the file name.
			get { return "Callerel.BatchFile.Batch_Icon32.gif"; }
		}

		public string Icon16ResourceName
		{
			get { return "Callerel.BatchFile.Batch_Icon16.gif"; }
		}

		public string ShowStepConfiguration(string configXml, string stepName, int stepNumber, IModuleConfigServices services)
		{
			ConfigDlg dlg = null;

			try
			{
				dlg = new ConfigDlg();
				// SetData runs before ShowDialog so the dialog opens showing the existing step
				// settings.
				dlg.SetData(configXml, stepName, stepNumber, services);
				DialogResult dlgResult = dlg.ShowDialog();	// show the config dialog as modal
				if (dlgResult != DialogResult.OK)			// user cancelled out of the dialog box
					return null;							// return null to indicate that the user cancelled
				string modConfigXml;
				// Edited XML is only read after OK, so edits made before a cancel are dropped.
				dlg.GetData(out modConfigXml);
				return modConfigXml;						// return config xml back to the caller
			}
			finally
			{
				// The finally block disposes the dialog whether ShowDialog returns or throws.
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
				// Null or empty search text counts as no match, without parsing the XML.
				if (searchText == null || searchText.Length == 0)
					return false;
				StepConfigSettings ss = new StepConfigSettings();
				ss.Load(configXml);
				return ss.Find(searchText);
			}
			catch
			{
				// Any exception from loading or searching, such as malformed XML, is reported to
				// the host as no match.
				return false;	// invalid xml, cannot find search text
			}
		}

		public void ShowStaticConfiguration(IModuleConfigServices services)
		{
			MessageBox.Show("batch file static config");
		}

		public void ShowAboutBox(IModuleConfigServices services)
		{
			AboutDlg dlg = null;

			try
			{
				dlg = new AboutDlg();
				dlg.SetData(this.Version);
				dlg.ShowDialog();	// show the aboutbox dialog as modal
			}
			finally
			{
				if (dlg != null)
				{
					dlg.Dispose();
				}
			}
		}

		/// <summary>
		/// Nothing is held to release here, because each dialog is disposed inside the method that
		/// opened it.
		/// </summary>
		public void Dispose()
		{
		}

		#endregion		// IModuleConfig interface methods

	}	// end class ModuleConfig

}	// end namespace Callerel.BatchFile
