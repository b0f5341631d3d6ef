/*
 * Locates the repository and its bin/ folder, starts built programs as child processes, and loads
 * plugin modules through PluginModuleLoader using the engine's ModuleConfig/ModuleRuntime type
 * names. With these, a test can run one step or open a configuration dialog. RunDialog drives a
 * modal Windows Forms dialog by hooking Application.Idle and handing the first newly visible form
 * to the test. RuntimeServices, ConfigServices and ActivityLog implement the engine's service
 * interfaces by recording log lines, progress percentages and help page ids in public lists that
 * tests read afterwards. Their registry calls store nothing and return the default.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Windows.Forms;
using Callerel.DataBatcherModuleItf;

// The dialogs run on the test thread, one test at a time.
[assembly: Xunit.CollectionBehavior(DisableTestParallelization = true)]

namespace Callerel.Tests
{
	/// <summary>
	/// Finds the programs and modules built into bin/, runs them and loads modules the way the
	/// engine does.
	/// </summary>
	internal static class TestHost
	{
		/// <summary>
		/// Walks up from the base directory until a folder holds DataBatcher.slnx. If none does,
		/// GetDirectoryName ends up returning null and Path.Combine throws.
		/// </summary>
		public static string RepoRoot
		{
			get
			{
				string folder = AppDomain.CurrentDomain.BaseDirectory;
				while (!File.Exists(Path.Combine(folder, "DataBatcher.slnx")))
					folder = Path.GetDirectoryName(folder);
				return folder;
			}
		}

		/// <summary>
		/// Recomputed on every access by walking up from the base directory again.
		/// </summary>
		public static string BinFolder
		{
			get { return Path.Combine(RepoRoot, "bin"); }
		}

		public static string NewTempFolder()
		{
			// Guid format "N" gives 32 hex digits without hyphens, so each call gets its own
			// folder.
			string folder = Path.Combine(Path.GetTempPath(), "dbtests-" + Guid.NewGuid().ToString("N"));
			Directory.CreateDirectory(folder);
			return folder;
		}

		/// <summary>
		/// A copy of bin/ with the empty modules list, so that installs don't touch bin/ itself.
		/// </summary>
		public static string NewInstallFolder()
		{
			string folder = NewTempFolder();
			// Copies top-level files only, skipping .bak files; subfolders of bin/ are not copied.
			foreach (string file in Directory.GetFiles(BinFolder))
			{
				if (!file.EndsWith(".bak"))
					File.Copy(file, Path.Combine(folder, Path.GetFileName(file)));
			}
			// Replaces any copied PluginModules.xml with a list that has no modules.
			File.WriteAllText(Path.Combine(folder, "PluginModules.xml"),
				"<DataBatcherPluginModulesList Version=\"1.0\"><Modules/></DataBatcherPluginModulesList>");
			return folder;
		}

		/// <summary>
		/// Runs a .NET program (under Mono where that is the runtime) and returns its exit code.
		/// </summary>
		public static int Run(string exePathname, string arguments, out string output)
		{
			ProcessStartInfo info = new ProcessStartInfo();
			// Type.GetType("Mono.Runtime") is non-null only under Mono, where the program is
			// started through the mono launcher with its quoted path as the first argument.
			if (Type.GetType("Mono.Runtime") != null)
			{
				info.FileName = "mono";
				info.Arguments = "\"" + exePathname + "\" " + arguments;
			}
			else
			{
				info.FileName = exePathname;
				info.Arguments = arguments;
			}
			// Redirecting the streams requires UseShellExecute to be false.
			info.UseShellExecute = false;
			info.RedirectStandardOutput = true;
			info.RedirectStandardError = true;
			using (Process process = Process.Start(info))
			{
				// Stderr is drained asynchronously while stdout is read to its end, so a child
				// that fills the stderr pipe doesn't stall. The two texts are concatenated, not
				// interleaved.
				System.Threading.Tasks.Task<string> error = process.StandardError.ReadToEndAsync();
				output = process.StandardOutput.ReadToEnd() + error.Result;
				process.WaitForExit();
				return process.ExitCode;
			}
		}

		public static PluginModuleLoader NewLoader(string assemblyName, string ns)
		{
			string pathname = Path.Combine(BinFolder, assemblyName);
			PluginModuleLoader loader = new PluginModuleLoader();
			// Both types come from the same assembly; the loader's messages go to a new
			// ActivityLog that isn't returned.
			loader.Initialize(pathname, ns + ".ModuleConfig", pathname, ns + ".ModuleRuntime", new ActivityLog());
			return loader;
		}

		/// <summary>
		/// Runs one step of a module from bin/ as the engine does.
		/// </summary>
		public static FileSet RunStep(string assemblyName, string ns, string configXml, FileSet incoming, RuntimeServices services)
		{
			IModuleRuntime runtime = NewLoader(assemblyName, ns).NewRuntimeInstance();
			// Each call loads a fresh runtime, and it is disposed even when ExecuteStep throws.
			try
			{
				return runtime.ExecuteStep(configXml, incoming, services);
			}
			finally
			{
				runtime.Dispose();
			}
		}

		public static IModuleConfig NewConfig(string assemblyName, string ns)
		{
			return NewLoader(assemblyName, ns).NewConfigInstance();
		}

		/// <summary>
		/// Shows a step's configuration dialog and, once it is shown, lets the test fill it in and
		/// press its buttons.  Returns what ShowStepConfiguration returned.
		/// </summary>
		public static string ShowStepConfiguration(string assemblyName, string ns, string configXml, ConfigServices services, Action<Form> onShown)
		{
			IModuleConfig config = NewConfig(assemblyName, ns);
			// The step name "Step" and the number 2 are passed unchanged on every call.
			return RunDialog(onShown, delegate { return config.ShowStepConfiguration(configXml, "Step", 2, services); });
		}

		/// <summary>
		/// Runs code that shows a modal dialog; once the dialog is visible, onShown gets it.
		/// </summary>
		public static T RunDialog<T>(Action<Form> onShown, Func<T> show)
		{
			bool done = false;
			// Forms already open before show runs are recorded, so only a form that show opens is
			// handed on.
			List<Form> before = new List<Form>();
			foreach (Form form in Application.OpenForms)
				before.Add(form);
			EventHandler idle = null;
			// A modal dialog runs its own message loop, which raises Application.Idle, so this
			// handler fires while show is still blocked.
			idle = delegate
			{
				foreach (Form form in Application.OpenForms)
				{
					if (done || before.Contains(form) || !form.Visible)
						continue;
					// done is set and the handler removed before onShown, which may close the
					// form; idles raised meanwhile must not call onShown again.
					done = true;
					Application.Idle -= idle;
					onShown(form);
					return;
				}
			};
			Application.Idle += idle;
			try
			{
				return show();
			}
			finally
			{
				// Unhooks again in case show returns without ever showing a form, so no handler
				// outlives the call.
				Application.Idle -= idle;
			}
		}

		public static T Find<T>(Control parent, string name) where T : Control
		{
			// Searches all descendants. A missing name throws IndexOutOfRangeException, and a
			// control of the wrong type throws InvalidCastException.
			return (T)parent.Controls.Find(name, true)[0];
		}

		public static void Click(Control parent, string buttonName)
		{
			// PerformClick raises the button's Click event on this thread, as a user's click
			// would.
			Find<Button>(parent, buttonName).PerformClick();
		}
	}


	/// <summary>
	/// The test's own engine services: everything is recorded.
	/// </summary>
	internal class RuntimeServices : IModuleRuntimeServices
	{
		/// <summary>
		/// Holds one entry per log call: WARNING, ERROR or FATAL prefixes, and "[name]" or "[end]"
		/// around activities.
		/// </summary>
		public List<string> Log = new List<string>();
		public List<int> Percentages = new List<int>();
		public string WorkFolder;
		public bool ErrorsAreFatal;
		public bool WarningsAreFatal;
		public bool Terminated;

		public RuntimeServices(string workFolder)
		{
			WorkFolder = workFolder;
		}

		public string Text
		{
			get { return String.Join("\n", Log.ToArray()); }
		}

		public bool HasErrors
		{
			// True when any line starts with ERROR or FATAL; WARNING lines don't count.
			get { return Log.Exists(delegate(string line) { return line.StartsWith("ERROR") || line.StartsWith("FATAL"); }); }
		}

		/// <summary>
		/// All six version properties report 1.0.0.0.
		/// </summary>
		public Version EngineProductVersion { get { return new Version(1, 0, 0, 0); } }
		public Version EngineAssemblyVersion { get { return new Version(1, 0, 0, 0); } }
		public Version EngineFileVersion { get { return new Version(1, 0, 0, 0); } }
		public Version ModuleItfProductVersion { get { return new Version(1, 0, 0, 0); } }
		public Version ModuleItfAssemblyVersion { get { return new Version(1, 0, 0, 0); } }
		public Version ModuleItfFileVersion { get { return new Version(1, 0, 0, 0); } }
		public string RegistryLocation { get { return ""; } }
		public void SetRegistryValue(string name, string data) { }
		public string GetRegistryValue(string name, string defaultData) { return defaultData; }
		/// <summary>
		/// Nothing is ever cancelled, so IsCancelledOrTerminated simply mirrors Terminated.
		/// </summary>
		public bool IsCancelled { get { return false; } }
		public bool IsTerminated { get { return Terminated; } }
		public bool IsCancelledOrTerminated { get { return Terminated; } }
		public string WorkFolderPathname { get { return WorkFolder; } }
		public bool TreatErrorsAsFatal { get { return ErrorsAreFatal; } }
		public bool TreatWarningsAsFatal { get { return WarningsAreFatal; } }
		public void TerminateJob() { Terminated = true; }
		public void LogMessage(string message) { Log.Add(message); }
		public void LogWarningMessage(string message) { Log.Add("WARNING " + message); }
		public void LogErrorMessage(string message) { Log.Add("ERROR " + message); }
		public void LogFatalErrorMessage(string message) { Log.Add("FATAL " + message); }
		public void StartLogActivity(string name) { Log.Add("[" + name + "]"); }
		public void EndLogActivity() { Log.Add("[end]"); }
		/// <summary>
		/// Only the percentage-only overload records anything; the overloads taking a task name
		/// discard their arguments.
		/// </summary>
		public void Progress(string task, int percentageComplete) { }
		public void Progress(string task) { }
		public void Progress(int percentageComplete) { Percentages.Add(percentageComplete); }
	}


	/// <summary>
	/// The test's own job-editor services: help pages and messages are recorded.
	/// </summary>
	internal class ConfigServices : IModuleConfigServices
	{
		public List<string> HelpPages = new List<string>();

		/// <summary>
		/// All six versions are null on the configuration side.
		/// </summary>
		public Version EngineProductVersion { get { return null; } }
		public Version EngineAssemblyVersion { get { return null; } }
		public Version EngineFileVersion { get { return null; } }
		public Version ModuleItfProductVersion { get { return null; } }
		public Version ModuleItfAssemblyVersion { get { return null; } }
		public Version ModuleItfFileVersion { get { return null; } }
		public string RegistryLocation { get { return ""; } }
		public void SetRegistryValue(string name, string data) { }
		public string GetRegistryValue(string name, string defaultData) { return defaultData; }
		public string AppDisplayName { get { return "Tests"; } }
		/// <summary>
		/// Messages and files are dropped; only help page ids are kept, in call order.
		/// </summary>
		public void ShowMessage(string message) { }
		public void ShowMessage(string message, string caption) { }
		public void ShowErrorMessage(string errorMessage) { }
		public void ShowErrorMessage(string errorMessage, string caption) { }
		public void DisplayFile(string filename, bool quoted) { }
		public void ShowBuiltInHelpPage(string pageId) { HelpPages.Add(pageId); }
	}


	/// <summary>
	/// Receives PluginModuleLoader's messages; activity start and end are ignored, and errors get
	/// the ERROR prefix.
	/// </summary>
	internal class ActivityLog : IActivityLogWriter
	{
		public List<string> Log = new List<string>();

		public void OnStartActivity(string activityName) { }
		public void OnEndActivity() { }
		public void LogMessage(string message) { Log.Add(message); }
		public void LogErrorMessage(string message) { Log.Add("ERROR " + message); }
	}
}
