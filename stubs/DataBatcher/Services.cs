// Stand-in for the services that the DataBatcher application hands to the plug-in modules: the
// engine's runtime services (a console log) and the job editor's configuration services (message
// boxes; there is no help system, so a help page's id is printed).
using System;
using System.Diagnostics;
using System.Reflection;
using System.Windows.Forms;
using Microsoft.Win32;

using Callerel.DataBatcherModuleItf;

namespace Callerel.DataBatcher
{
	/// <summary>
	/// Services common to the engine and the job editor: versions and per-module registry values.
	/// </summary>
	internal abstract class CommonServices : IModuleCommonServices
	{
		private Guid m_moduleId;

		protected CommonServices(Guid moduleId)
		{
			m_moduleId = moduleId;
		}

		public Guid ModuleId
		{
			get { return m_moduleId; }
			set { m_moduleId = value; }
		}

		#region IModuleCommonServices members

		public Version EngineProductVersion
		{
			get { return FileVersion(Assembly.GetExecutingAssembly(), true); }
		}

		public Version EngineAssemblyVersion
		{
			get { return Assembly.GetExecutingAssembly().GetName().Version; }
		}

		public Version EngineFileVersion
		{
			get { return FileVersion(Assembly.GetExecutingAssembly(), false); }
		}

		public Version ModuleItfProductVersion
		{
			get { return FileVersion(FileSet.GetAssembly(), true); }
		}

		public Version ModuleItfAssemblyVersion
		{
			get { return FileSet.GetAssembly().GetName().Version; }
		}

		public Version ModuleItfFileVersion
		{
			get { return FileVersion(FileSet.GetAssembly(), false); }
		}

		public string RegistryLocation
		{
			get { return @"HKEY_CURRENT_USER\Software\Callerel\DataBatcher\Modules\" + m_moduleId.ToString("B"); }
		}

		public void SetRegistryValue(string name, string data)
		{
			Registry.SetValue(RegistryLocation, name, data);
		}

		public string GetRegistryValue(string name, string defaultData)
		{
			object data = Registry.GetValue(RegistryLocation, name, defaultData);
			return (data == null) ? defaultData : data.ToString();
		}

		#endregion

		/// <summary>
		/// The product or file version of an assembly, or null if it can't be read.
		/// </summary>
		private static Version FileVersion(Assembly assembly, bool product)
		{
			try
			{
				FileVersionInfo info = FileVersionInfo.GetVersionInfo(assembly.Location);
				return new Version(product ? info.ProductVersion : info.FileVersion);
			}
			catch
			{
				return null;
			}
		}
	}


	/// <summary>
	/// The engine's services while a job runs: everything logged is printed.
	/// </summary>
	internal sealed class RuntimeServices : CommonServices, IModuleRuntimeServices
	{
		private string m_workFolderPathname;
		private bool m_treatErrorsAsFatal;
		private bool m_treatWarningsAsFatal;
		private bool m_terminated;
		private bool m_errorLogged;

		public RuntimeServices(string workFolderPathname, bool treatErrorsAsFatal, bool treatWarningsAsFatal)
			: base(Guid.Empty)
		{
			m_workFolderPathname = workFolderPathname;
			m_treatErrorsAsFatal = treatErrorsAsFatal;
			m_treatWarningsAsFatal = treatWarningsAsFatal;
		}

		/// <summary>
		/// True once an error or a fatal error has been logged.
		/// </summary>
		public bool ErrorLogged
		{
			get { return m_errorLogged; }
		}

		#region IModuleRuntimeServices members

		public bool IsCancelled
		{
			get { return false; }
		}

		public bool IsTerminated
		{
			get { return m_terminated; }
		}

		public bool IsCancelledOrTerminated
		{
			get { return IsCancelled || IsTerminated; }
		}

		public string WorkFolderPathname
		{
			get { return m_workFolderPathname; }
		}

		public bool TreatErrorsAsFatal
		{
			get { return m_treatErrorsAsFatal; }
		}

		public bool TreatWarningsAsFatal
		{
			get { return m_treatWarningsAsFatal; }
		}

		public void TerminateJob()
		{
			Console.WriteLine("The job was terminated.");
			m_terminated = true;
		}

		public void LogMessage(string message)
		{
			Console.WriteLine(message);
		}

		public void LogWarningMessage(string message)
		{
			Console.WriteLine("WARNING: " + message);
		}

		public void LogErrorMessage(string message)
		{
			Console.WriteLine("ERROR: " + message);
			m_errorLogged = true;
		}

		public void LogFatalErrorMessage(string message)
		{
			Console.WriteLine("FATAL ERROR: " + message);
			m_errorLogged = true;
		}

		public void StartLogActivity(string name)
		{
			Console.WriteLine("[" + name + "]");
		}

		public void EndLogActivity()
		{
			Console.WriteLine("[end]");
		}

		public void Progress(string task, int percentageComplete)
		{
			Console.WriteLine("Progress: " + task + " " + percentageComplete.ToString() + "%");
		}

		public void Progress(string task)
		{
			Console.WriteLine("Progress: " + task);
		}

		public void Progress(int percentageComplete)
		{
			Console.WriteLine("Progress: " + percentageComplete.ToString() + "%");
		}

		#endregion
	}


	/// <summary>
	/// The job editor's services while a module shows its dialogs.
	/// </summary>
	internal sealed class ConfigServices : CommonServices, IModuleConfigServices
	{
		public ConfigServices(Guid moduleId)
			: base(moduleId)
		{
		}

		#region IModuleConfigServices members

		public string AppDisplayName
		{
			get { return "DataBatcher"; }
		}

		public void ShowMessage(string message)
		{
			ShowMessage(message, AppDisplayName);
		}

		public void ShowMessage(string message, string caption)
		{
			MessageBox.Show(message, caption, MessageBoxButtons.OK, MessageBoxIcon.Information);
		}

		public void ShowErrorMessage(string errorMessage)
		{
			ShowErrorMessage(errorMessage, AppDisplayName);
		}

		public void ShowErrorMessage(string errorMessage, string caption)
		{
			MessageBox.Show(errorMessage, caption, MessageBoxButtons.OK, MessageBoxIcon.Error);
		}

		public void DisplayFile(string filename, bool quoted)
		{
			Console.WriteLine("Display file: " + (quoted ? "\"" + filename + "\"" : filename));
		}

		public void ShowBuiltInHelpPage(string pageId)
		{
			Console.WriteLine("Help page: " + pageId);
		}

		#endregion
	}


	/// <summary>
	/// Prints what PluginModuleLoader logs while it loads a module.
	/// </summary>
	internal sealed class ConsoleLog : IActivityLogWriter
	{
		public void OnStartActivity(string activityName)
		{
			Console.Error.WriteLine("[" + activityName + "]");
		}

		public void OnEndActivity()
		{
			Console.Error.WriteLine("[end]");
		}

		public void LogMessage(string message)
		{
			Console.Error.WriteLine(message);
		}

		public void LogErrorMessage(string message)
		{
			Console.Error.WriteLine("ERROR: " + message);
		}
	}
}
