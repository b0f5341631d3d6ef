/*
 * Loads the PowerShell module from bin/ through TestHost and checks both of its halves: the step
 * runtime and the configuration. The runtime tests cover which configuration XML passes the
 * incoming set straight through, how invalid XML is logged and when it ends the job, and the log a
 * successful script writes. The configuration tests cover text search in a step's configuration
 * and the dialog's round trip. Each runtime test builds its own FileSet and RuntimeServices over a
 * new temp folder, so logs and flags never carry over.
 */
using System;
using System.Security;
using System.Windows.Forms;
using Callerel.DataBatcherModuleItf;
using Xunit;

namespace Callerel.Tests
{
	public class PowerShellTests
	{
		private const string Dll = "Callerel.PowerShell.dll";
		private const string Ns = "Callerel.PowerShell";

		/// <summary>
		/// SecurityElement.Escape turns characters such as &lt; and &amp; into entities, so a
		/// script like "$a &lt; $b" still gives well-formed XML.
		/// </summary>
		private static string Script(string text)
		{
			return "<PowerShell Version=\"1.0\"><ScriptText>" + SecurityElement.Escape(text) + "</ScriptText></PowerShell>";
		}

		[Fact]
		public void PassesTheIncomingSetOnWithoutAScript()
		{
			FileSet incoming = new FileSet();
			incoming.Add(new FileSetItem("a.txt"));
			RuntimeServices services = new RuntimeServices(TestHost.NewTempFolder());
			// An empty configuration, a whitespace-only script and a root without ScriptText must
			// each return the very same FileSet object.
			Assert.Same(incoming, TestHost.RunStep(Dll, Ns, "", incoming, services));
			Assert.Same(incoming, TestHost.RunStep(Dll, Ns, Script(" \n\t "), incoming, services));
			Assert.Same(incoming, TestHost.RunStep(Dll, Ns, "<PowerShell/>", incoming, services));
			Assert.Contains("There is no PowerShell script to execute.", services.Log);
			Assert.False(services.HasErrors);
		}

		[Fact]
		public void InvalidConfigurationTerminatesOnlyWhenErrorsAreFatal()
		{
			FileSet incoming = new FileSet();
			RuntimeServices services = new RuntimeServices(TestHost.NewTempFolder());
			// While ErrorsAreFatal is false, a wrong root element only adds an ERROR line and the
			// incoming set still comes back.
			Assert.Same(incoming, TestHost.RunStep(Dll, Ns, "<Script/>", incoming, services));
			Assert.Contains("ERROR The configuration XML is invalid.  The name of the root element is invalid (should be \"PowerShell\").", services.Log);
			Assert.False(services.Terminated);

			// Once errors are fatal, XML that isn't well-formed makes the step return null and
			// call TerminateJob.
			services.ErrorsAreFatal = true;
			Assert.Null(TestHost.RunStep(Dll, Ns, "<PowerShell>", incoming, services));
			Assert.True(services.Terminated);
		}

		[Fact]
		public void RunsTheScriptInARunspaceAndReturnsItsOutgoingSet()
		{
			FileSet incoming = new FileSet();
			incoming.Add(new FileSetItem("a.txt"));
			RuntimeServices services = new RuntimeServices(TestHost.NewTempFolder());
			FileSet result = TestHost.RunStep(Dll, Ns, Script("foreach ($i in $DbIncomingFileSet) { $DbOutGoingFileSet.AddCopy($i) }"), incoming, services);
			Assert.NotNull(result);
			Assert.NotSame(incoming, result);
			// Activities nest, so the outer "[PowerShell script]" closes with the last of the
			// three "[end]" lines.
			Assert.Equal(new[] {
				"[PowerShell script]", "[Checking the syntax of the specified PowerShell script]", "The syntax of the script is OK.", "[end]",
				"[Running the specified PowerShell script]", "Finished running.  Pipeline state = Completed", "[end]", "[end]" },
				services.Log.ToArray());
		}

		[Fact]
		public void FindsTextInTheScript()
		{
			IModuleConfig config = TestHost.NewConfig(Dll, Ns);
			ConfigServices services = new ConfigServices();
			// The match ignores case, yet the test expects "Version", an attribute name in the
			// XML, not to match; malformed XML gives false.
			Assert.True(config.FindInStepConfiguration("get-childitem", Script("Get-ChildItem $DbWorkFolderPathname"), services));
			Assert.False(config.FindInStepConfiguration("Version", Script("Get-ChildItem"), services));
			Assert.False(config.FindInStepConfiguration("x", "<PowerShell", services));
		}

		[Fact]
		public void DialogReturnsWhatItShows()
		{
			ConfigServices services = new ConfigServices();
			string result = TestHost.ShowStepConfiguration(Dll, Ns, Script("Get-Date"), services, delegate(Form dialog)
			{
				Assert.Equal("PowerShell Module", dialog.Text);
				Assert.Equal("Get-Date", TestHost.Find<TextBox>(dialog, "scriptTB").Text);
				TestHost.Find<TextBox>(dialog, "scriptTB").Text = "$a = 1 -lt 2";
				TestHost.Click(dialog, "helpBtn");
				TestHost.Click(dialog, "okBtn");
			});
			// The edited script comes back escaped as Script escapes it, and Help recorded one
			// page id.
			Assert.Equal(Script("$a = 1 -lt 2"), result);
			Assert.Equal(new[] { "PowerShellModule_ConfigDlg" }, services.HelpPages.ToArray());
		}
	}
}
