// Stand-in for the DataBatcher application (the job editor and build engine that host the plug-in
// modules), which is not part of this code.  It does only the host's part, through the interface
// library's own classes: it reads the Plugin Modules List file that RegisterDBModule writes, loads
// modules with PluginModuleLoader, runs a job's steps, shows a step's configuration dialog and a
// module's About box, searches step configurations and checks the registered modules.
using System;
using System.Collections;
using System.Configuration;
using System.Globalization;
using System.IO;
using System.Reflection;
using System.Xml;

using Callerel.DataBatcherModuleItf;

namespace Callerel.DataBatcher
{
	/// <summary>
	/// The stand-in engine's commands.
	/// </summary>
	internal sealed class Program
	{
		#region Entry point

		[STAThread]
		static int Main(string[] args)
		{
			try
			{
				string command = (args.Length > 0) ? args[0].ToLowerInvariant() : "";
				if (command == "run" && args.Length == 2)
					return RunJob(args[1]);
				if (command == "configure" && args.Length == 3)
					return ConfigureStep(args[1], Int32.Parse(args[2], CultureInfo.InvariantCulture));
				if (command == "find" && args.Length == 3)
					return FindInJob(args[1], args[2]);
				if (command == "about" && args.Length == 2)
					return ShowAboutBox(args[1]);
				if (command == "check" && args.Length == 1)
					return CheckModules();

				Console.WriteLine("DataBatcher (engine stand-in)");
				Console.WriteLine("  DataBatcher run JOBFILE              Runs the job's steps in order.");
				Console.WriteLine("  DataBatcher configure JOBFILE N      Shows step N's configuration dialog.");
				Console.WriteLine("  DataBatcher find JOBFILE TEXT        Lists the steps whose configuration contains TEXT.");
				Console.WriteLine("  DataBatcher about MODULE             Shows a module's About box (name or ID).");
				Console.WriteLine("  DataBatcher check                    Checks every registered module.");
				return 1;
			}
			catch (Exception ex)
			{
				Console.Error.WriteLine("Error: " + ex.Message);
				return 1;
			}
		}

		#endregion

		#region Commands

		/// <summary>
		/// Runs the job's steps in order, each step's outgoing FileSet being the next one's incoming
		/// FileSet, and prints the log and the last FileSet.  Returns 1 when an error was logged.
		/// </summary>
		private static int RunJob(string jobPathname)
		{
			XmlDocument job = LoadJob(jobPathname);
			XmlElement root = job.DocumentElement;
			RuntimeServices services = new RuntimeServices(
				ResolveWorkFolder(jobPathname, root.GetAttribute("WorkFolder")),
				Helper.StringToBool(root.GetAttribute("TreatErrorsAsFatal"), false),
				Helper.StringToBool(root.GetAttribute("TreatWarningsAsFatal"), false));
			ConsoleLog log = new ConsoleLog();

			FileSet fileSet = new FileSet();
			int stepNumber = 0;
			foreach (XmlElement step in root.SelectNodes("Step"))
			{
				stepNumber++;
				// A terminated job stops once the step that terminated it has ended.
				if (services.IsCancelledOrTerminated)
					break;

				Console.WriteLine(String.Format(CultureInfo.InvariantCulture, "Step {0} '{1}' ({2})",
					stepNumber, step.GetAttribute("Name"), step.GetAttribute("Module")));
				RegisteredModule module = FindModule(step.GetAttribute("Module"));
				IModuleRuntime runtime = module.CreateLoader(log).NewRuntimeInstance();
				if (runtime == null)
				{
					services.LogFatalErrorMessage("Failed to create the module's runtime instance.");
					break;
				}
				services.ModuleId = module.Id;
				try
				{
					FileSet outgoingFileSet = runtime.ExecuteStep(GetStepConfig(step), fileSet, services);
					fileSet = (outgoingFileSet == null) ? new FileSet() : outgoingFileSet;
				}
				finally
				{
					runtime.Dispose();
				}
			}

			Console.WriteLine("Outgoing FileSet:");
			Console.WriteLine(fileSet.FormattedXml);
			return services.ErrorLogged ? 1 : 0;
		}

		/// <summary>
		/// Shows step N's configuration dialog and writes a changed configuration back into the job.
		/// </summary>
		private static int ConfigureStep(string jobPathname, int stepNumber)
		{
			XmlDocument job = LoadJob(jobPathname);
			XmlElement step = job.DocumentElement.SelectSingleNode(String.Format(
				CultureInfo.InvariantCulture, "Step[{0}]", stepNumber)) as XmlElement;
			if (step == null)
				throw new ApplicationException("The job has no step " + stepNumber.ToString(CultureInfo.InvariantCulture) + ".");

			RegisteredModule module = FindModule(step.GetAttribute("Module"));
			IModuleConfig config = module.CreateConfig();
			string newConfigXml;
			try
			{
				newConfigXml = config.ShowStepConfiguration(GetStepConfig(step), step.GetAttribute("Name"),
					stepNumber, new ConfigServices(module.Id));
			}
			finally
			{
				config.Dispose();
			}
			if (newConfigXml == null)
			{
				Console.WriteLine("The configuration was not changed.");
				return 0;
			}

			step.InnerXml = newConfigXml;
			job.Save(jobPathname);
			Console.WriteLine("Saved the new configuration of step " + stepNumber.ToString(CultureInfo.InvariantCulture) + ".");
			return 0;
		}

		/// <summary>
		/// Prints the numbers of the steps whose configuration contains the text.
		/// </summary>
		private static int FindInJob(string jobPathname, string searchText)
		{
			XmlDocument job = LoadJob(jobPathname);
			int stepNumber = 0;
			foreach (XmlElement step in job.DocumentElement.SelectNodes("Step"))
			{
				stepNumber++;
				RegisteredModule module = FindModule(step.GetAttribute("Module"));
				IModuleConfig config = module.CreateConfig();
				try
				{
					if (config.FindInStepConfiguration(searchText, GetStepConfig(step), new ConfigServices(module.Id)))
						Console.WriteLine(stepNumber.ToString(CultureInfo.InvariantCulture));
				}
				finally
				{
					config.Dispose();
				}
			}
			return 0;
		}

		private static int ShowAboutBox(string moduleNameOrId)
		{
			RegisteredModule module = FindModule(moduleNameOrId);
			IModuleConfig config = module.CreateConfig();
			try
			{
				config.ShowAboutBox(new ConfigServices(module.Id));
			}
			finally
			{
				config.Dispose();
			}
			return 0;
		}

		/// <summary>
		/// Checks every registered module against the values cached in the list.
		/// </summary>
		private static int CheckModules()
		{
			ArrayList modules = RegisteredModule.LoadList();
			Console.WriteLine(String.Format(CultureInfo.InvariantCulture, "{0} registered module(s).", modules.Count));
			bool allOK = true;
			foreach (RegisteredModule module in modules)
			{
				Console.WriteLine(String.Format(CultureInfo.InvariantCulture, "Module '{0}' {1} ({2})",
					module.Name, module.Version, module.Id));
				PluginModuleLoader loader = module.CreateLoader(new ConsoleLog());
				bool moduleOK;
				string result;
				loader.CheckStatus(module.Id, module.Version, module.Name, module.Description,
					module.SupportsAboutBox, module.SupportsStepConfig, module.SupportsStaticConfig,
					new PluginModuleLoader.CheckStatusFeedback(OnCheckStatus), out moduleOK, out result);
				Console.WriteLine(result);
				allOK &= moduleOK;
			}
			return allOK ? 0 : 1;
		}

		private static void OnCheckStatus(int checkNumber, string activity, bool finished, string result)
		{
			if (finished)
				Console.WriteLine(String.Format(CultureInfo.InvariantCulture, "  {0,2}. {1} {2}", checkNumber, activity, result));
		}

		#endregion

		#region Helpers

		private static XmlDocument LoadJob(string jobPathname)
		{
			XmlDocument job = new XmlDocument();
			job.Load(jobPathname);
			if (job.DocumentElement.Name != "Job")
				throw new ApplicationException("The name of the job file's root element isn't \"Job\".");
			return job;
		}

		/// <summary>
		/// A relative work folder is taken as relative to the job file's folder.
		/// </summary>
		private static string ResolveWorkFolder(string jobPathname, string workFolder)
		{
			string jobFolder = Path.GetDirectoryName(Path.GetFullPath(jobPathname));
			return Path.GetFullPath(Path.Combine(jobFolder, workFolder));
		}

		/// <summary>
		/// The step's configuration is its child element; a step without one has the empty
		/// configuration.
		/// </summary>
		private static string GetStepConfig(XmlElement step)
		{
			foreach (XmlNode node in step.ChildNodes)
			{
				if (node is XmlElement)
					return node.OuterXml;
			}
			return "";
		}

		/// <summary>
		/// Finds a registered module by its name or ID; the highest version wins.
		/// </summary>
		private static RegisteredModule FindModule(string nameOrId)
		{
			RegisteredModule found = null;
			foreach (RegisteredModule module in RegisteredModule.LoadList())
			{
				if (String.Compare(module.Name, nameOrId, StringComparison.OrdinalIgnoreCase) != 0 &&
					String.Compare(module.Id.ToString(), nameOrId.Trim('{', '}'), StringComparison.OrdinalIgnoreCase) != 0)
					continue;
				if (found == null || module.Version > found.Version)
					found = module;
			}
			if (found == null)
				throw new ApplicationException("No registered module is named '" + nameOrId + "'.");
			return found;
		}

		#endregion
	}


	/// <summary>
	/// One entry of the Plugin Modules List file.
	/// </summary>
	internal sealed class RegisteredModule
	{
		public Guid Id;
		public Version Version;
		public string Name;
		public string Description;
		public bool SupportsStepConfig;
		public bool SupportsStaticConfig;
		public bool SupportsAboutBox;
		public string ConfigAssembly;
		public string ConfigType;
		public string RuntimeAssembly;
		public string RuntimeType;

		/// <summary>
		/// The folder of DataBatcher.exe, against which relative pathnames are resolved.
		/// </summary>
		public static string ExeFolder
		{
			get { return Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location); }
		}

		/// <summary>
		/// Reads the list named by the PluginModulesListFile setting.
		/// </summary>
		public static ArrayList LoadList()
		{
			string listPathname = ConfigurationManager.AppSettings["PluginModulesListFile"];
			if (listPathname == null || listPathname.Length == 0)
				throw new ApplicationException("DataBatcher.exe.config doesn't name the Plugin Modules List file.");
			XmlDocument doc = new XmlDocument();
			doc.Load(Resolve(listPathname));

			ArrayList modules = new ArrayList();
			foreach (XmlElement element in doc.DocumentElement.SelectNodes("Modules/Module"))
			{
				RegisteredModule module = new RegisteredModule();
				module.Id = new Guid(element.GetAttribute("ID"));
				module.Version = new Version(element.GetAttribute("Version"));
				module.Name = element.GetAttribute("Name");
				module.Description = element.GetAttribute("Description");
				module.SupportsStepConfig = Helper.StringToBool(element.GetAttribute("SupportsStepConfig"));
				module.SupportsStaticConfig = Helper.StringToBool(element.GetAttribute("SupportsStaticConfig"));
				module.SupportsAboutBox = Helper.StringToBool(element.GetAttribute("SupportsAboutBox"));
				module.ConfigAssembly = element.GetAttribute("ConfigAssembly");
				module.ConfigType = element.GetAttribute("ConfigType");
				module.RuntimeAssembly = element.GetAttribute("RuntimeAssembly");
				module.RuntimeType = element.GetAttribute("RuntimeType");
				modules.Add(module);
			}
			return modules;
		}

		/// <summary>
		/// A relative pathname (RegisterDBModule's /r option) is relative to the exe's folder.
		/// </summary>
		public static string Resolve(string pathname)
		{
			if (Path.IsPathRooted(pathname))
				return pathname;
			return Path.GetFullPath(Path.Combine(ExeFolder, pathname.Replace('\\', Path.DirectorySeparatorChar)));
		}

		public PluginModuleLoader CreateLoader(IActivityLogWriter log)
		{
			PluginModuleLoader loader = new PluginModuleLoader();
			loader.Initialize(Resolve(ConfigAssembly), ConfigType, Resolve(RuntimeAssembly), RuntimeType, log);
			return loader;
		}

		public IModuleConfig CreateConfig()
		{
			IModuleConfig config = CreateLoader(new ConsoleLog()).NewConfigInstance();
			if (config == null)
				throw new ApplicationException("Failed to create the module's configuration instance.");
			return config;
		}
	}
}
