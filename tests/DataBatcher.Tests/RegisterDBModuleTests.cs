/*
 * Runs RegisterDBModule.exe as a child process in a fresh copy of bin/ and checks its exit code
 * and console output. Every test starts from TestHost.NewInstallFolder, so changes to
 * PluginModules.xml land in a temp folder rather than bin/. Tests that need entries overwrite that
 * list with ListWithModules first. The cases cover the usage text and each command-line error,
 * uninstalling with and without a version, and a missing or broken list with and without /i. The
 * last case removes files the program expects in its own folder.
 */
using System;
using System.IO;
using Xunit;

namespace Callerel.Tests
{
	/// <summary>
	/// RegisterDBModule.exe run as users run it, beside the engine stand-in.
	/// </summary>
	public class RegisterDBModuleTests
	{
		private const string ListWithModules =
			"<DataBatcherPluginModulesList Version=\"1.0\"><Modules>" +
			"<Module Name=\"A\" ID=\"11111111-1111-1111-1111-111111111111\" Version=\"1.0.0.0\" Description=\"d\" ConfigAssembly=\"a.dll\" ConfigType=\"A.C\" RuntimeAssembly=\"a.dll\" RuntimeType=\"A.R\" />" +
			"<Module Name=\"A\" ID=\"11111111-1111-1111-1111-111111111111\" Version=\"2.0.0.0\" Description=\"d\" ConfigAssembly=\"a.dll\" ConfigType=\"A.C\" RuntimeAssembly=\"a.dll\" RuntimeType=\"A.R\" />" +
			"<Module Name=\"B\" ID=\"22222222-2222-2222-2222-222222222222\" Version=\"1.0.0.0\" Description=\"d\" ConfigAssembly=\"b.dll\" ConfigType=\"B.C\" RuntimeAssembly=\"b.dll\" RuntimeType=\"B.R\" />" +
			"</Modules></DataBatcherPluginModulesList>";

		/// <summary>
		/// Runs the program from the given folder so it picks up the files copied there; output
		/// holds all of stdout followed by all of stderr.
		/// </summary>
		internal static int Register(string folder, string arguments, out string output)
		{
			return TestHost.Run(Path.Combine(folder, "RegisterDBModule.exe"), arguments, out output);
		}

		[Fact]
		public void NoArgumentsPrintsUsage()
		{
			string output;
			// Running with no arguments is not an error: it exits with 0 and prints the usage
			// text, including the /r option.
			Assert.Equal(0, Register(TestHost.NewInstallFolder(), "", out output));
			Assert.Contains("RegisterDBModule action={Install|Uninstall}", output);
			Assert.Contains("/r        Store relative pathnames when installing.", output);
		}

		[Fact]
		public void EachArgumentErrorIsReported()
		{
			string folder = TestHost.NewInstallFolder();
			// Each row pairs arguments with a fragment of the message they must produce.
			// "moduleVersion=1.0" fails because a version needs four parts, as in 1.0.0.0. The
			// last four rows each leave out one of configFile, configType, runtimeFile and
			// runtimeType.
			string[,] cases = {
				{ "action=Install action=Install", "Can't have more than one \"action=\" argument." },
				{ "action=Remove", "Unrecognised action \"Remove\"." },
				{ "action=Uninstall moduleId=xyz", "Unrecognised module identifier." },
				{ "action=Uninstall moduleId=11111111-1111-1111-1111-111111111111 moduleVersion=1.0", "all four parts must be specified" },
				{ "action=Uninstall moduleVersion=1.0.0.0 moduleVersion=1.0.0.0", "Can't have more than one \"moduleVersion=\" argument." },
				{ "action=Uninstall /x", "Unrecognised (or invalid use of) argument \"/x\"" },
				{ "/e", "No action was specified." },
				{ "action=Uninstall", "The identifier of the module to uninstall is missing." },
				{ "action=Install configType=A.C runtimeFile=a.dll runtimeType=A.R", "The pathname of the assembly that contains the configuration type is missing." },
				{ "action=Install configFile=a.dll runtimeFile=a.dll runtimeType=A.R", "The name of the configuration type is missing." },
				{ "action=Install configFile=a.dll configType=A.C runtimeType=A.R", "The pathname of the assembly that contains the runtime type is missing." },
				{ "action=Install configFile=a.dll configType=A.C runtimeFile=a.dll", "The name of the runtime type is missing." },
			};
			// GetLength(0) is the row count, 12; exit code 1 and the shared heading are checked
			// for every row.
			for (int i = 0; i < cases.GetLength(0); i++)
			{
				string output;
				Assert.Equal(1, Register(folder, cases[i, 0], out output));
				Assert.Contains("Invalid command-line arguments.", output);
				Assert.Contains(cases[i, 1], output);
			}
		}

		[Fact]
		public void UninstallWithAndWithoutModuleVersion()
		{
			string folder = TestHost.NewInstallFolder();
			string list = Path.Combine(folder, "PluginModules.xml");
			File.WriteAllText(list, ListWithModules);
			string output;

			Assert.Equal(0, Register(folder, "action=Uninstall moduleId=11111111-1111-1111-1111-111111111111 moduleVersion=2.0.0.0", out output));
			Assert.Contains("Successfully uninstalled 1 instance of the specified plugin module.", output);
			Assert.Contains("Version=\"1.0.0.0\"", File.ReadAllText(list));
			Assert.DoesNotContain("Version=\"2.0.0.0\"", File.ReadAllText(list));
			Assert.True(File.Exists(list + ".bak"));

			// The list is reset first. An identifier in braces is accepted, and with no version
			// both A instances go while B stays.
			File.WriteAllText(list, ListWithModules);
			Assert.Equal(0, Register(folder, "action=Uninstall moduleId={11111111-1111-1111-1111-111111111111}", out output));
			Assert.Contains("Successfully uninstalled 2 instances of the specified plugin module.", output);
			Assert.DoesNotContain("Name=\"A\"", File.ReadAllText(list));
			Assert.Contains("Name=\"B\"", File.ReadAllText(list));

			// A third run finds nothing to remove and still exits with 0.
			Assert.Equal(0, Register(folder, "action=Uninstall moduleId=11111111-1111-1111-1111-111111111111", out output));
			Assert.Contains("No instances of the specified plugin module were uninstalled.", output);
		}

		[Fact]
		public void MissingOrBrokenListFileNeedsIgnoreOption()
		{
			string folder = TestHost.NewInstallFolder();
			string list = Path.Combine(folder, "PluginModules.xml");
			string uninstall = "action=Uninstall moduleId=11111111-1111-1111-1111-111111111111";
			string output;

			// A missing list fails with exit 1 unless /i is given; with /i the run succeeds and
			// removes nothing.
			File.Delete(list);
			Assert.Equal(1, Register(folder, uninstall, out output));
			Assert.Contains("doesn't exist.", output);
			Assert.Equal(0, Register(folder, uninstall + " /i", out output));
			Assert.Contains("No instances of the specified plugin module were uninstalled.", output);

			// Truncated XML fails to load, and /i again lets the run succeed.
			File.WriteAllText(list, "<DataBatcherPluginModulesList><Modules>");
			Assert.Equal(1, Register(folder, uninstall, out output));
			Assert.Contains("Failed to load file", output);
			Assert.Equal(0, Register(folder, uninstall + " /i", out output));
			Assert.Contains("No instances of the specified plugin module were uninstalled.", output);

			// Well-formed XML with the wrong root element gives exit 1; /i isn't tried here.
			File.WriteAllText(list, "<OtherList/>");
			Assert.Equal(1, Register(folder, uninstall, out output));
			Assert.Contains("The name of the root element isn't \"DataBatcherPluginModulesList\".", output);
		}

		[Fact]
		public void EngineFilesMustStandBesideIt()
		{
			string folder = TestHost.NewInstallFolder();
			string output;
			// A config whose appSettings holds no entries replaces the copied one, and the run
			// fails looking for its key.
			File.WriteAllText(Path.Combine(folder, "DataBatcher.exe.config"), "<configuration><appSettings/></configuration>");
			Assert.Equal(1, Register(folder, "action=Uninstall moduleId=11111111-1111-1111-1111-111111111111", out output));
			Assert.Contains("Failed to find the key/value pair", output);

			// The empty config is still in place, yet the test expects the output to name the
			// deleted DataBatcherModuleItf.dll.
			File.Delete(Path.Combine(folder, "DataBatcherModuleItf.dll"));
			Assert.Equal(1, Register(folder, "action=Uninstall moduleId=11111111-1111-1111-1111-111111111111", out output));
			Assert.Contains("Failed to find file 'DataBatcherModuleItf.dll'", output);
		}
	}
}
