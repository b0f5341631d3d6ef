/*
 * Tests the file-source module, which gives a job a FileSet that is either held in the step's
 * configuration or loaded from a FileSet file; the Selected attribute picks the source. It covers
 * installing with the register tool and its /l, /e and /r options, and the engine executable's
 * check, run and find commands. It also runs the step directly and covers invalid configuration,
 * search and the dialog. The step returns null rather than a set when it has nothing to supply or
 * fails.
 */
using System;
using System.IO;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using Callerel.DataBatcherModuleItf;
using Xunit;

namespace Callerel.Tests
{
	public class FileSourceTests
	{
		private const string Dll = "Callerel.FileSource.dll";
		private const string Ns = "Callerel.FileSource";
		/// <summary>
		/// Install arguments naming the assembly and types for configuration and runtime; some
		/// tests rewrite parts of it to point at a subfolder, a missing folder or a wrong type.
		/// </summary>
		private const string Install = "action=Install configFile=Callerel.FileSource.dll configType=Callerel.FileSource.ModuleConfig runtimeFile=Callerel.FileSource.dll runtimeType=Callerel.FileSource.ModuleRuntime";
		/// <summary>
		/// The module's ID as the module list is expected to record it.
		/// </summary>
		private const string Id = "d195053c-67f7-4421-892a-84a253a2c5d9";

		/// <summary>
		/// Builds a configuration with one selected source holding a FileSet serialised by
		/// SaveToXmlDoc.
		/// </summary>
		private static string Contained(params string[] pathnames)
		{
			FileSet fileSet = new FileSet();
			foreach (string pathname in pathnames)
				fileSet.Add(new FileSetItem(pathname));
			return "<Sources><Source Selected=\"True\">" + fileSet.SaveToXmlDoc().OuterXml + "</Source></Sources>";
		}

		/// <summary>
		/// Two sources: an empty contained set that isn't selected, and a selected FileSetFile
		/// source with the given pathname, so the selected one must be the one used.
		/// </summary>
		private static string FromFile(string pathname)
		{
			return "<Sources><Source>" + new FileSet().SaveToXmlDoc().OuterXml + "</Source>" +
				"<Source Selected=\"True\"><FileSetFile Pathname=\"" + pathname + "\" /></Source></Sources>";
		}

		[Fact]
		public void InstallsWithEachOption()
		{
			string folder = TestHost.NewInstallFolder();
			string list = Path.Combine(folder, "PluginModules.xml");
			string output;

			Assert.Equal(0, RegisterDBModuleTests.Register(folder, Install, out output));
			Assert.Contains("Successfully installed the plugin module.", output);
			Assert.Equal(0, RegisterDBModuleTests.Register(folder, Install, out output));
			string text = File.ReadAllText(list);
			// Installing twice still succeeds and leaves one Module entry: the first and last
			// positions of <Module are the same.
			Assert.Equal(text.IndexOf("<Module "), text.LastIndexOf("<Module "));
			Assert.Contains("Name=\"File Source\" ID=\"" + Id + "\" Version=\"1.0.0.0\"", text);
			// Without /r the assembly pathname is stored in full.
			Assert.Contains("ConfigAssembly=\"" + Path.Combine(folder, Dll) + "\"", text);
			Assert.Matches("<Icon32>R0lGOD[^<]+</Icon32>", text);
			// The stored GIF ends with its trailer byte, with nothing after it.
			byte[] icon = Convert.FromBase64String(Regex.Match(text, "<Icon16>([^<]+)</Icon16>").Groups[1].Value);
			Assert.Equal(0x3B, icon[icon.Length - 1]);

			// The engine stand-in checks the cached values against the module itself.
			Assert.Equal(0, TestHost.Run(Path.Combine(folder, "DataBatcher.exe"), "check", out output));
			Assert.Contains("13. Consistency of the plugin module's capabilities... OK", output);
			// Editing the cached version makes check exit with 1 and report both version numbers.
			File.WriteAllText(list, text.Replace("Version=\"1.0.0.0\"", "Version=\"1.0.0.7\""));
			Assert.Equal(1, TestHost.Run(Path.Combine(folder, "DataBatcher.exe"), "check", out output));
			Assert.Contains("Mismatch between the real version number (1.0.0.0) and the cached version number (1.0.0.7).", output);

			// /l: a later version stays; /e: earlier versions go.
			File.WriteAllText(list, text.Replace("Version=\"1.0.0.0\"", "Version=\"2.0.0.0\""));
			Assert.Equal(0, RegisterDBModuleTests.Register(folder, Install + " /l", out output));
			Assert.Contains("wasn't installed because a later version is already installed", output);
			File.WriteAllText(list, text.Replace("Version=\"1.0.0.0\"", "Version=\"0.9.0.0\""));
			Assert.Equal(0, RegisterDBModuleTests.Register(folder, Install + " /e", out output));
			text = File.ReadAllText(list);
			Assert.DoesNotContain("0.9.0.0", text);
			Assert.Contains("Version=\"1.0.0.0\"", text);

			// /r: relative pathnames that the engine still resolves, here from a subfolder.
			Directory.CreateDirectory(Path.Combine(folder, "mods"));
			File.Copy(Path.Combine(folder, Dll), Path.Combine(folder, "mods", Dll));
			// The File= values now point into mods/, and /r stores them relative, with a backslash
			// separator; the engine's check still finds the module.
			Assert.Equal(0, RegisterDBModuleTests.Register(folder, Install.Replace("File=", "File=mods/") + " /r", out output));
			Assert.Contains("ConfigAssembly=\"mods\\" + Dll + "\"", File.ReadAllText(list));
			Assert.Equal(0, TestHost.Run(Path.Combine(folder, "DataBatcher.exe"), "check", out output));
			Assert.Contains("The plugin module is OK.", output);

			// A file in a folder that doesn't exist, or a configuration type that doesn't
			// implement the module configuration interface, makes the tool return 1.
			Assert.Equal(1, RegisterDBModuleTests.Register(folder, Install.Replace("File=", "File=none/"), out output));
			Assert.Contains("doesn't exist.", output);
			Assert.Equal(1, RegisterDBModuleTests.Register(folder, Install.Replace("Type=Callerel.FileSource.ModuleConfig", "Type=Callerel.FileSource.Sources"), out output));
			Assert.Contains("The configuration type doesn't implement interface", output);
		}

		[Fact]
		public void RunsAJobThroughTheEngine()
		{
			string folder = TestHost.NewInstallFolder();
			string output;
			RegisterDBModuleTests.Register(folder, Install, out output);
			string job = Path.Combine(folder, "job.xml");
			// The job runs the module by its Name with a contained set of two items; the engine's
			// output shows the count and the set's XML.
			File.WriteAllText(job, "<Job WorkFolder=\"work\"><Step Name=\"s\" Module=\"File Source\">" + Contained("a.txt", "b.txt") + "</Step></Job>");
			Assert.Equal(0, TestHost.Run(Path.Combine(folder, "DataBatcher.exe"), "run \"" + job + "\"", out output));
			Assert.Contains("Source of files = an in-step FileSet containing 2 items.", output);
			Assert.Contains("<Item Pathname=\"b.txt\"", output);

			// The find command matches B.TXT against b.txt regardless of case.
			Assert.Equal(0, TestHost.Run(Path.Combine(folder, "DataBatcher.exe"), "find \"" + job + "\" B.TXT", out output));
			Assert.StartsWith("1", output);
		}

		[Fact]
		public void SuppliesTheContainedOrTheFileSetFile()
		{
			string work = TestHost.NewTempFolder();
			RuntimeServices services = new RuntimeServices(work);
			// The empty incoming set is ignored; the result is the contained set.
			FileSet result = TestHost.RunStep(Dll, Ns, Contained("x.txt"), new FileSet(), services);
			Assert.Equal(new[] { "x.txt" }, LibraryTests.Pathnames(result));

			FileSet saved = new FileSet();
			saved.Add(new FileSetItem("from-file.txt"));
			saved.SaveToFile(Path.Combine(work, "list.dbfs"));
			// The FileSet file pathname is resolved against the work folder and the file is
			// loaded.
			result = TestHost.RunStep(Dll, Ns, FromFile("list.dbfs"), new FileSet(), services);
			Assert.Equal(new[] { "from-file.txt" }, LibraryTests.Pathnames(result));
			Assert.Contains("Resolved the FileSet file pathname to '" + Path.Combine(work, "list.dbfs") + "'.", services.Log);
			Assert.False(services.Terminated);

			// An empty FileSet file pathname gives null without terminating the job; an empty
			// configuration string also gives null.
			Assert.Null(TestHost.RunStep(Dll, Ns, FromFile(""), new FileSet(), services));
			Assert.False(services.Terminated);
			Assert.Null(TestHost.RunStep(Dll, Ns, "", new FileSet(), services));

			// A missing FileSet file is fatal even though ErrorsAreFatal isn't set, and the job
			// terminates.
			Assert.Null(TestHost.RunStep(Dll, Ns, FromFile("missing.dbfs"), new FileSet(), services));
			Assert.True(services.Terminated);
			Assert.StartsWith("FATAL Failed to load the FileSet file.", services.Log[services.Log.Count - 1]);
		}

		[Fact]
		public void InvalidConfigurationTerminatesTheJob()
		{
			RuntimeServices services = new RuntimeServices(TestHost.NewTempFolder());
			// Unlike the sink and batch-file modules, this one logs invalid configuration as fatal
			// and terminates the job without ErrorsAreFatal being set.
			Assert.Null(TestHost.RunStep(Dll, Ns, "<Other/>", new FileSet(), services));
			Assert.True(services.Terminated);
			Assert.Contains("FATAL The configuration XML is invalid.  The name of the root element is invalid (should be \"Sources\").", services.Log);

			services = new RuntimeServices(TestHost.NewTempFolder());
			// An unknown element in a source counts as one item that can't be loaded.
			Assert.Null(TestHost.RunStep(Dll, Ns, "<Sources><Source><Unknown/></Source></Sources>", new FileSet(), services));
			Assert.Contains("FATAL The configuration XML is invalid.  1 item(s) could not be loaded.", services.Log);
		}

		[Fact]
		public void FindsTextInTheConfiguration()
		{
			IModuleConfig config = TestHost.NewConfig(Dll, Ns);
			ConfigServices services = new ConfigServices();
			// The search ignores case and covers both pathnames in the contained set and the
			// FileSet file pathname; an empty search text and malformed XML find nothing.
			Assert.True(config.FindInStepConfiguration("X.T", Contained("a.txt", "x.txt"), services));
			Assert.True(config.FindInStepConfiguration("LIST", FromFile("list.dbfs"), services));
			Assert.False(config.FindInStepConfiguration("zzz", FromFile("list.dbfs"), services));
			Assert.False(config.FindInStepConfiguration("", FromFile("list.dbfs"), services));
			Assert.False(config.FindInStepConfiguration("a", "<broken", services));
		}

		[Fact]
		public void DialogReturnsWhatItShows()
		{
			ConfigServices services = new ConfigServices();
			string shownPathname = null;
			string result = TestHost.ShowStepConfiguration(Dll, Ns, Contained("a.txt"), services, delegate(Form dialog)
			{
				// The group box caption is built from the step name and number that
				// ShowStepConfiguration supplies.
				Assert.Equal("Configuration of 'Step', step number 2", TestHost.Find<GroupBox>(dialog, "configGB").Text);
				Assert.True(TestHost.Find<RadioButton>(dialog, "containedFileSetRB").Checked);
				shownPathname = TestHost.Find<FileSetUC>(dialog, "sourceFileSetUC").FileSet[0].Pathname;
				TestHost.Click(dialog, "helpBtn");
				// After switching to the FileSetFile source and typing a pathname, OK returns the
				// new configuration.
				TestHost.Find<RadioButton>(dialog, "fileSetFileRB").Checked = true;
				TestHost.Find<TextBox>(dialog, "fileSetFilePathTB").Text = "list.dbfs";
				TestHost.Click(dialog, "okBtn");
			});
			Assert.Equal("a.txt", shownPathname);
			Assert.Equal(new[] { "FileSourceModule_ConfigDlg" }, services.HelpPages.ToArray());
			Assert.Contains("<FileSetFile Pathname=\"list.dbfs\" />", result);
			Assert.Contains("<Source Selected=\"True\"><FileSetFile", result);
			// The contained set with a.txt is kept in the result even though the FileSetFile
			// source is now the selected one.
			Assert.Contains("<Item Pathname=\"a.txt\"", result);

			// The saved result, fed back in, opens with the file source selected and its pathname
			// shown; Cancel makes ShowStepConfiguration return null.
			result = TestHost.ShowStepConfiguration(Dll, Ns, result, services, delegate(Form dialog)
			{
				Assert.True(TestHost.Find<RadioButton>(dialog, "fileSetFileRB").Checked);
				Assert.Equal("list.dbfs", TestHost.Find<TextBox>(dialog, "fileSetFilePathTB").Text);
				TestHost.Click(dialog, "cancelBtn");
			});
			Assert.Null(result);
		}
	}
}
