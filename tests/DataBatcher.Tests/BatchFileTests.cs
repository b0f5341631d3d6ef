/*
 * Tests the batch-file module in two ways: through the engine executable after installing it, and
 * by running its runtime step directly with recording services. It also tests its search and its
 * configuration dialog. A step either runs a named script (RunFile) or writes a template to a file
 * and runs that (FromTemplate). The tests check log lines, the terminated flag and the files
 * written. Scripts get a #!/bin/sh first line and the executable bit so they can be started. They
 * keep the .bat extension that the module demands.
 */
using System;
using System.IO;
using System.Security;
using System.Windows.Forms;
using Callerel.DataBatcherModuleItf;
using Xunit;

namespace Callerel.Tests
{
	public class BatchFileTests
	{
		/// <summary>
		/// Assembly file and namespace handed to TestHost so it can load the module's runtime and
		/// configuration types.
		/// </summary>
		private const string Dll = "Callerel.BatchFile.dll";
		private const string Ns = "Callerel.BatchFile";

		private static string RunFile(string pathname)
		{
			// The pathname goes into the attribute unescaped, so callers pass only names without
			// quotes, ampersands or angle brackets.
			return "<BatchFile RunSpecificBatchFile=\"True\" BatchFilePathnameToRun=\"" + pathname + "\" />";
		}

		private static string FromTemplate(string template, string pathname)
		{
			// SecurityElement.Escape escapes the template text so characters such as < and &
			// survive in XML; the pathname is not escaped. AutoDeleteTemplateFile is False, so the
			// generated file stays for the assertions to read.
			return "<BatchFile RunSpecificBatchFile=\"False\" TemplateFilePathname=\"" + pathname + "\" AutoDeleteTemplateFile=\"False\">" +
				"<TemplateText>" + SecurityElement.Escape(template) + "</TemplateText></BatchFile>";
		}

		private static string Script(string folder, string name, string text)
		{
			string pathname = Path.Combine(folder, name);
			// The shebang line lets the file be run whatever its extension, and the trailing
			// newline ends the last command.
			File.WriteAllText(pathname, "#!/bin/sh\n" + text + "\n");
			// WaitForExit makes sure the mode change is done before the test uses the file.
			System.Diagnostics.Process.Start("chmod", "+x \"" + pathname + "\"").WaitForExit();
			return pathname;
		}

		[Fact]
		public void RunsAGivenScriptInAJob()
		{
			string folder = TestHost.NewInstallFolder();
			string output;
			// Installs the module into a fresh install folder, then runs a job whose step names
			// the script relative to the job's work folder. The output must show the pathname
			// resolved against that folder, the script's echo and the exit message.
			RegisterDBModuleTests.Register(folder, "action=Install configFile=Callerel.BatchFile.dll configType=Callerel.BatchFile.ModuleConfig runtimeFile=Callerel.BatchFile.dll runtimeType=Callerel.BatchFile.ModuleRuntime", out output);
			Directory.CreateDirectory(Path.Combine(folder, "work"));
			Script(Path.Combine(folder, "work"), "hello.bat", "echo hello from the script");
			string job = Path.Combine(folder, "job.xml");
			File.WriteAllText(job, "<Job WorkFolder=\"work\"><Step Name=\"s\" Module=\"Batch File\">" + RunFile("hello.bat") + "</Step></Job>");
			Assert.Equal(0, TestHost.Run(Path.Combine(folder, "DataBatcher.exe"), "run \"" + job + "\"", out output));
			Assert.Contains("Resolved the pathname to '" + Path.Combine(folder, "work", "hello.bat") + "'.", output);
			Assert.Contains("hello from the script", output);
			Assert.Contains("The batch file process exited.", output);
		}

		[Fact]
		public void LogsWhatCantBeRun()
		{
			string work = TestHost.NewTempFolder();
			// script.sh has the wrong extension. The module logs an error and returns the incoming
			// set itself, and because errors aren't fatal the job isn't terminated.
			Script(work, "script.sh", "true");
			FileSet incoming = new FileSet();
			RuntimeServices services = new RuntimeServices(work);
			Assert.Same(incoming, TestHost.RunStep(Dll, Ns, RunFile("script.sh"), incoming, services));
			Assert.Contains("ERROR The file does not have a .bat or .cmd extension, and so can't be run.", services.Log);
			Assert.False(services.Terminated);

			services = new RuntimeServices(work);
			services.ErrorsAreFatal = true;
			// missing.bat has the right extension but doesn't exist. Its status is logged and,
			// since ErrorsAreFatal is set, the job is terminated.
			TestHost.RunStep(Dll, Ns, RunFile("missing.bat"), incoming, services);
			Assert.Contains("Status = Doesn't exist", services.Log);
			Assert.Contains("ERROR Can't run the batch file; its status indicates why not.", services.Log);
			Assert.True(services.Terminated);

			services = new RuntimeServices(work);
			// An empty pathname is not an error: a message is logged, no error is recorded, and
			// the activity is still closed, so the last log line is [end].
			TestHost.RunStep(Dll, Ns, RunFile(""), incoming, services);
			Assert.Contains("There is no batch file to run.", services.Log);
			Assert.False(services.HasErrors);
			Assert.Equal("[end]", services.Log[services.Log.Count - 1]);
		}

		[Fact]
		public void WritesTheTemplateWithItsSubstitutions()
		{
			string work = Path.Combine(TestHost.NewTempFolder(), "work");
			FileSet incoming = new FileSet();
			// a.txt is a relative file item and /abs/folder an absolute one; the two flags passed
			// to each FileSetItem reappear in the template as _File_ and _Subs_.
			incoming.Add(new FileSetItem("a.txt", true, false));
			incoming.Add(new FileSetItem("/abs/folder", false, true));
			RuntimeServices services = new RuntimeServices(work);
			services.WarningsAreFatal = true;
			// Placeholders for item numbers past the set's count (3 and 12, with two items) are
			// replaced by nothing, which gives the [][][] line.
			string template = "w=_fb_WorkFolder_ e=_fb_ErrorsAreFatal_ x=_fb_WarningsAreFatal_ n=_fb_NumFileItems_\n" +
				"_fb_FileItem_Path_1_ _fb_FileItem_File_1_ _fb_FileItem_Subs_1_\n" +
				"_fb_FileItem_Path_2_ _fb_FileItem_File_2_ _fb_FileItem_Subs_2_\n" +
				"[_fb_FileItem_Path_3_][_fb_FileItem_File_12_][_fb_FileItem_Subs_3_]";
			TestHost.RunStep(Dll, Ns, FromTemplate(template, ""), incoming, services);
			// The relative a.txt comes out resolved against the work folder and /abs/folder as it
			// is; the flags come out as 1 and 0, and the fatal settings as e=0 and x=1. The work
			// folder didn't exist before the step, so the step creates it.
			Assert.Equal("w=" + work + " e=0 x=1 n=2\n" + Path.Combine(work, "a.txt") + " 1 0\n/abs/folder 0 1\n[][][]",
				File.ReadAllText(Path.Combine(work, "generated1.bat")));
			// There is no command interpreter to start a generated file with, and that is logged.
			Assert.Contains(services.Log, delegate(string line) { return line.StartsWith("ERROR An error occurred while running, or attempting to run, the batch file."); });

			// A second template step in the same work folder, with an empty pathname, gets the
			// next generated name, generated2.bat; an empty set gives a count of 0.
			TestHost.RunStep(Dll, Ns, FromTemplate("echo _fb_NumFileItems_", ""), new FileSet(), services);
			Assert.Equal("echo 0", File.ReadAllText(Path.Combine(work, "generated2.bat")));
			Assert.Contains("Batch file pathname = '" + Path.Combine(work, "generated2.bat") + "'.", services.Log);
		}

		[Fact]
		public void RewritesAReadOnlyTargetAndChecksItsExtension()
		{
			string work = TestHost.NewTempFolder();
			string target = Path.Combine(work, "target.cmd");
			File.WriteAllText(target, "old");
			// The target is made read-only first, so the step has to log that it removes the
			// attribute before it can overwrite the content.
			File.SetAttributes(target, FileAttributes.ReadOnly);
			RuntimeServices services = new RuntimeServices(work);
			TestHost.RunStep(Dll, Ns, FromTemplate("new", "target.cmd"), new FileSet(), services);
			Assert.Contains("Removing the read-only attribute so that the file can be written to.", services.Log);
			Assert.Equal("new", File.ReadAllText(target));

			services = new RuntimeServices(work);
			// A .txt target is refused before anything is written, so not even the sub folder in
			// its pathname is created.
			TestHost.RunStep(Dll, Ns, FromTemplate("new", Path.Combine("sub", "target.txt")), new FileSet(), services);
			Assert.Contains("ERROR The pathname does not have a .bat or .cmd extension, and so a batch file can't be generated and run.", services.Log);
			Assert.False(Directory.Exists(Path.Combine(work, "sub")));
		}

		[Fact]
		public void InvalidConfigurationTerminatesOnlyWhenErrorsAreFatal()
		{
			FileSet incoming = new FileSet();
			RuntimeServices services = new RuntimeServices(TestHost.NewTempFolder());
			// A root element other than BatchFile is logged as invalid configuration and the
			// incoming set passes through; the job isn't terminated because errors aren't fatal.
			Assert.Same(incoming, TestHost.RunStep(Dll, Ns, "<Other/>", incoming, services));
			Assert.Contains("ERROR The configuration XML is invalid.  The name of the root element is invalid (should be \"BatchFile\").", services.Log);
			Assert.False(services.Terminated);

			services.ErrorsAreFatal = true;
			// Malformed XML with ErrorsAreFatal set terminates the job; the same services object
			// is reused, so its earlier log lines remain.
			TestHost.RunStep(Dll, Ns, "<BatchFile", incoming, services);
			Assert.True(services.Terminated);
		}

		[Fact]
		public void FindsTextInTheConfiguration()
		{
			IModuleConfig config = TestHost.NewConfig(Dll, Ns);
			ConfigServices services = new ConfigServices();
			// The search ignores case (HELLO matches hello.bat, OUT. matches out.bat) and looks at
			// pathnames and template text but not at attribute values such as True.
			Assert.True(config.FindInStepConfiguration("HELLO", RunFile("hello.bat"), services));
			// ]]> in the template is found, so the search runs on the template as the user wrote
			// it, not on its escaped form.
			Assert.True(config.FindInStepConfiguration("echo ]]>", FromTemplate("Echo ]]> done", "out.bat"), services));
			Assert.True(config.FindInStepConfiguration("OUT.", FromTemplate("echo", "out.bat"), services));
			Assert.False(config.FindInStepConfiguration("True", RunFile("hello.bat"), services));
		}

		[Fact]
		public void DialogReturnsWhatItShows()
		{
			ConfigServices services = new ConfigServices();
			string result = TestHost.ShowStepConfiguration(Dll, Ns, RunFile("hello.bat"), services, delegate(Form dialog)
			{
				// The dialog opens with the given configuration: the specific-file option
				// selected, its pathname shown and the template box disabled. The test then
				// switches to template mode, fills in the fields, and clicks Help and then OK.
				Assert.True(TestHost.Find<RadioButton>(dialog, "specificRB").Checked);
				Assert.Equal("hello.bat", TestHost.Find<TextBox>(dialog, "batchPathTB").Text);
				Assert.False(TestHost.Find<TextBox>(dialog, "templateTB").Enabled);
				TestHost.Find<RadioButton>(dialog, "templateRB").Checked = true;
				TestHost.Find<TextBox>(dialog, "templateTB").Text = "echo _fb_NumFileItems_ ]]>";
				TestHost.Find<TextBox>(dialog, "templateFileTB").Text = "gen.bat";
				TestHost.Find<CheckBox>(dialog, "autoDeleteCB").Checked = true;
				TestHost.Click(dialog, "helpBtn");
				TestHost.Click(dialog, "okBtn");
			});
			// The result carries Version 1.0 and keeps BatchFilePathnameToRun although template
			// mode is chosen. The template sits in a CDATA section, where ]]> is stored as
			// _end_of_cdata_ because it can't appear inside CDATA.
			Assert.Equal("<BatchFile Version=\"1.0\" RunSpecificBatchFile=\"False\" BatchFilePathnameToRun=\"hello.bat\" " +
				"TemplateFilePathname=\"gen.bat\" AutoDeleteTemplateFile=\"True\">" +
				"<TemplateText><![CDATA[echo _fb_NumFileItems_ _end_of_cdata_]]></TemplateText></BatchFile>", result);
			// Help is asked for once, with the dialog's own page id.
			Assert.Equal(new[] { "BatchFileModule_ConfigDlg" }, services.HelpPages.ToArray());
		}
	}
}
