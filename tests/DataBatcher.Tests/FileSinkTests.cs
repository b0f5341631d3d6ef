/*
 * Tests the file-sink module, whose configuration has two actions. One writes the set's pathnames
 * to a text file and the other saves the set itself, and each has its own pathname, append flag
 * and enabled flag. The step runs directly with recording services and must return the incoming
 * set. The tests check the files in the work folder, progress percentages, appending and default
 * extensions. They also check that errors terminate the job only when errors are fatal, plus the
 * search and the dialog.
 */
using System;
using System.IO;
using System.Windows.Forms;
using Callerel.DataBatcherModuleItf;
using Xunit;

namespace Callerel.Tests
{
	public class FileSinkTests
	{
		private const string Dll = "Callerel.FileSink.dll";
		private const string Ns = "Callerel.FileSink";

		/// <summary>
		/// Booleans concatenate as True or False, the form the configuration uses; both actions get
		/// the same append flag.
		/// </summary>
		private static string Config(string writePathname, bool writeEnabled, string savePathname, bool saveEnabled, bool append)
		{
			return "<Actions Version=\"1.0\">" +
				"<Action><WriteFilenames Pathname=\"" + writePathname + "\" Append=\"" + append + "\" Enabled=\"" + writeEnabled + "\" /></Action>" +
				"<Action><SaveFileSet Pathname=\"" + savePathname + "\" Append=\"" + append + "\" Enabled=\"" + saveEnabled + "\" /></Action>" +
				"</Actions>";
		}

		private static FileSet Incoming(params string[] pathnames)
		{
			FileSet fileSet = new FileSet();
			foreach (string pathname in pathnames)
				fileSet.Add(new FileSetItem(pathname));
			return fileSet;
		}

		[Fact]
		public void WritesAndAppendsTheTextAndFileSetFiles()
		{
			string work = TestHost.NewTempFolder();
			RuntimeServices services = new RuntimeServices(work);
			FileSet incoming = Incoming("a.txt", "b.txt");
			// Pathnames without an extension get .txt for the name list and .dbfs for the saved
			// set, and the out subfolder is created. The step returns the incoming set itself.
			Assert.Same(incoming, TestHost.RunStep(Dll, Ns, Config("names", true, Path.Combine("out", "list"), true, false), incoming, services));
			Assert.Equal(new[] { "a.txt", "b.txt" }, File.ReadAllLines(Path.Combine(work, "names.txt")));
			FileSet saved = new FileSet();
			saved.LoadFromFile(Path.Combine(work, "out", "list.dbfs"));
			Assert.Equal(new[] { "a.txt", "b.txt" }, LibraryTests.Pathnames(saved));
			// Two actions: 50 after the first, 100 after the second (and once more after the loop).
			Assert.Equal(new[] { 50, 100, 100 }, services.Percentages.ToArray());

			// Append mode adds c.txt after a.txt and b.txt in both files, because the same work
			// folder is reused.
			TestHost.RunStep(Dll, Ns, Config("names", true, Path.Combine("out", "list"), true, true), Incoming("c.txt"), services);
			Assert.Equal(new[] { "a.txt", "b.txt", "c.txt" }, File.ReadAllLines(Path.Combine(work, "names.txt")));
			saved = new FileSet();
			saved.LoadFromFile(Path.Combine(work, "out", "list.dbfs"));
			Assert.Equal(new[] { "a.txt", "b.txt", "c.txt" }, LibraryTests.Pathnames(saved));

			// Pathnames that already have an extension keep it, and with append off the file holds
			// only the new item.
			TestHost.RunStep(Dll, Ns, Config("names.lst", true, "set.xml", true, false), Incoming("d.txt"), services);
			Assert.Equal(new[] { "d.txt" }, File.ReadAllLines(Path.Combine(work, "names.lst")));
			Assert.True(File.Exists(Path.Combine(work, "set.xml")));
			Assert.False(services.HasErrors);
		}

		[Fact]
		public void DisabledOrEmptyActionsDoNothing()
		{
			string work = TestHost.NewTempFolder();
			RuntimeServices services = new RuntimeServices(work);
			// The write action is disabled and the save action has an empty pathname, so nothing
			// is written and the only log line is the pass-through message.
			TestHost.RunStep(Dll, Ns, Config("names", false, "", true, false), Incoming("a.txt"), services);
			Assert.Empty(Directory.GetFileSystemEntries(work));
			Assert.Equal(new[] { "Outgoing FileSet = incoming FileSet." }, services.Log.ToArray());
		}

		[Fact]
		public void InvalidConfigurationTerminatesOnlyWhenErrorsAreFatal()
		{
			FileSet incoming = Incoming("a.txt");
			string unknown = "<Actions><Action><Shred Pathname=\"x\" /></Action></Actions>";
			RuntimeServices services = new RuntimeServices(TestHost.NewTempFolder());
			// An unknown action element can't be loaded. The error names the count of failed
			// items, the set still passes through, and the job isn't terminated.
			Assert.Same(incoming, TestHost.RunStep(Dll, Ns, unknown, incoming, services));
			Assert.Contains("ERROR The configuration XML is invalid.  1 item(s) could not be loaded.", services.Log);
			Assert.False(services.Terminated);

			services = new RuntimeServices(TestHost.NewTempFolder());
			services.ErrorsAreFatal = true;
			// Malformed XML with errors fatal both records an error and terminates the job, yet
			// the incoming set is still returned.
			Assert.Same(incoming, TestHost.RunStep(Dll, Ns, "<Actions>", incoming, services));
			Assert.True(services.HasErrors);
			Assert.True(services.Terminated);

			// A pathname that can't be resolved is an error of the action itself.
			services = new RuntimeServices(TestHost.NewTempFolder());
			services.ErrorsAreFatal = true;
			// A pathname of spaces only fails when the write action resolves it.
			TestHost.RunStep(Dll, Ns, Config("   ", true, "", false, false), incoming, services);
			Assert.Contains(services.Log, delegate(string line) { return line.StartsWith("ERROR The file's pathname is invalid.  The pathname contains only whitespace."); });
			Assert.True(services.Terminated);
		}

		[Fact]
		public void FindsTextInTheConfiguration()
		{
			IModuleConfig config = TestHost.NewConfig(Dll, Ns);
			ConfigServices services = new ConfigServices();
			// The search ignores case and covers both pathnames, but not the True and False flags
			// in the attributes.
			Assert.True(config.FindInStepConfiguration("NAMES", Config("names", false, "set", false, false), services));
			Assert.True(config.FindInStepConfiguration("set", Config("names", false, "set", false, false), services));
			Assert.False(config.FindInStepConfiguration("True", Config("names", true, "set", true, true), services));
		}

		[Fact]
		public void DialogReturnsWhatItShows()
		{
			ConfigServices services = new ConfigServices();
			string result = TestHost.ShowStepConfiguration(Dll, Ns, Config("names", true, "set", false, true), services, delegate(Form dialog)
			{
				// The dialog shows the write action enabled with append on, and the disabled save
				// action with its pathname box disabled.
				Assert.True(TestHost.Find<CheckBox>(dialog, "writeEnabledCB").Checked);
				Assert.Equal("names", TestHost.Find<TextBox>(dialog, "writePathTB").Text);
				Assert.True(TestHost.Find<CheckBox>(dialog, "writeAppendCB").Checked);
				Assert.False(TestHost.Find<TextBox>(dialog, "savePathTB").Enabled);
				TestHost.Find<CheckBox>(dialog, "saveEnabledCB").Checked = true;
				TestHost.Find<TextBox>(dialog, "savePathTB").Text = "other";
				TestHost.Find<CheckBox>(dialog, "writeAppendCB").Checked = false;
				TestHost.Click(dialog, "helpBtn");
				TestHost.Click(dialog, "okBtn");
			});
			// Each action keeps its own append flag: unchecking write append gives False there,
			// while save keeps True from the given configuration and becomes enabled with the
			// typed pathname.
			Assert.Equal("<Actions Version=\"1.0\">" +
				"<Action><WriteFilenames Pathname=\"names\" Append=\"False\" Enabled=\"True\" /></Action>" +
				"<Action><SaveFileSet Pathname=\"other\" Append=\"True\" Enabled=\"True\" /></Action></Actions>", result);
			Assert.Equal(new[] { "FileSinkModule_ConfigDlg" }, services.HelpPages.ToArray());
		}
	}
}
