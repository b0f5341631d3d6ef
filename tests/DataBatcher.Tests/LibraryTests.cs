/*
 * Pins down the interface library's behavior that the modules depend on: FileSet persistence,
 * ownership and change events; how an item's status is classified; Helper's string and pathname
 * conversions; and the failure reports of PluginModuleLoader. Each test uses its own temporary
 * folder from TestHost and asserts only on values the library returns, logs or writes. Pathnames
 * flattens a FileSet into its item pathnames in order and is shared with the module tests.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using Callerel.DataBatcherModuleItf;
using Xunit;

namespace Callerel.Tests
{
	/// <summary>
	/// The interface library's rules that the modules rest on.
	/// </summary>
	public class LibraryTests
	{
		[Fact]
		public void FileSetSavesLoadsAndAppends()
		{
			// The sub folder doesn't exist yet, so saving must create it.
			string pathname = Path.Combine(TestHost.NewTempFolder(), "sub", "set.dbfs");
			FileSet fileSet = new FileSet();
			fileSet.Add(new FileSetItem("a.txt", true, false));
			fileSet.Add(new FileSetItem("folder", false, true));
			fileSet.SaveToFile(pathname);
			// Saving clears the Modified flag.
			Assert.False(fileSet.Modified);

			FileSet loaded = new FileSet();
			loaded.LoadFromFile(pathname);
			Assert.Equal(2, loaded.Count);
			Assert.Equal("a.txt", loaded[0].Pathname);
			Assert.False(loaded[0].IncludeSubfolders);
			Assert.False(loaded[1].CreateAsFile);
			// Loading again replaces the items.
			loaded.LoadFromFile(pathname);
			Assert.Equal(2, loaded.Count);

			FileSet more = new FileSet();
			more.Add(new FileSetItem("a.txt"));
			// Appending writes the new items after the ones already in the file.
			more.SaveToFile(pathname, true);
			loaded = new FileSet();
			loaded.LoadFromFile(pathname);
			Assert.Equal(new[] { "a.txt", "folder", "a.txt" }, Pathnames(loaded));

			// An unreadable file is overwritten when appending.
			File.WriteAllText(pathname, "not xml");
			// When the existing file can't be read, appending writes only the new items.
			more.SaveToFile(pathname, true);
			loaded = new FileSet();
			loaded.LoadFromFile(pathname);
			Assert.Equal(new[] { "a.txt" }, Pathnames(loaded));

			// A wrong root element and a missing file both raise the library's own exception.
			Assert.Throws<DBModuleItfException>(delegate { new FileSet().Load("<Other/>"); });
			Assert.Throws<DBModuleItfException>(delegate { new FileSet().LoadFromFile(pathname + ".missing"); });
		}

		[Fact]
		public void FileSetOwnershipAndDuplicateRules()
		{
			FileSet first = new FileSet();
			FileSet second = new FileSet();
			FileSetItem item = new FileSetItem(@"C:\A.txt");
			// Add returns the new item's index.
			Assert.Equal(0, first.Add(item));
			// An item belongs to at most one set, so a second set must take a copy through
			// AddCopy.
			Assert.Throws<ArgumentException>(delegate { second.Add(item); });
			Assert.Equal(0, second.AddCopy(item));
			Assert.NotSame(item, second[0]);

			// The duplicate check ignores case: with false the duplicate is refused (-1), with
			// true it is added at index 1.
			Assert.Equal(-1, first.Add(new FileSetItem(@"c:\a.TXT"), false));
			Assert.Equal(1, first.Add(new FileSetItem(@"c:\a.TXT"), true));
			// Every matching item is removed, whatever its case, and the count (2) is returned.
			Assert.Equal(2, first.RemovePathname(@"C:\A.TXT"));

			List<bool> events = new List<bool>();
			// The set starts unmodified, so two property changes raise a single event, and that
			// event carries true.
			second.Modified = false;
			second.FileSetModified += delegate(object sender, FileSetModifiedEventArgs e) { events.Add(e.Modified); };
			second[0].IncludeSubfolders = false;
			second[0].CreateAsFile = false;
			Assert.Equal(new[] { true }, events.ToArray());

			// Clone copies the items, so renaming in the clone leaves the source unchanged.
			FileSet clone = second.Clone();
			clone[0].Pathname = "changed";
			Assert.Equal(@"C:\A.txt", second[0].Pathname);
			// Removing an item the set doesn't hold throws instead of being ignored.
			Assert.Throws<ArgumentOutOfRangeException>(delegate { second.Remove(new FileSetItem("x")); });

			// A replaced item is detached and its replacement owned.
			FileSetItem displaced = second[0];
			FileSetItem replacement = new FileSetItem("b.txt");
			second.SetItemAtIndex(replacement, 0);
			Assert.True(second.Contains(replacement));
			Assert.Equal(0, first.Add(displaced));
			((IList)second)[0] = "c.txt";
			Assert.Equal(0, new FileSet().Add(replacement));
		}

		[Fact]
		public void CheckStatusClassifiesEachKindOfPathname()
		{
			string folder = TestHost.NewTempFolder();
			File.WriteAllText(Path.Combine(folder, "file.txt"), "");
			Directory.CreateDirectory(Path.Combine(folder, "sub"));

			// Whitespace alone counts as Empty. A NUL character, or a wildcard in the folder part,
			// is Invalid.
			Assert.Equal(FileSetItemStatus.Empty, new FileSetItem("  ").CheckStatus(folder).Status);
			Assert.Equal(FileSetItemStatus.Invalid, new FileSetItem("a\0b").CheckStatus(folder).Status);
			Assert.Equal(FileSetItemStatus.Invalid, new FileSetItem(@"C:\a*\b.txt").CheckStatus(folder).Status);
			// With no base folder, a relative name reports RelativePathname and a wildcard reports
			// WildcardSpec.
			Assert.Equal(FileSetItemStatus.RelativePathname, new FileSetItem("file.txt").CheckStatus().Status);
			Assert.Equal(FileSetItemStatus.WildcardSpec, new FileSetItem("*.txt").CheckStatus().Status);

			// With a base folder the name is resolved against it, and the base is recorded as
			// RelativeFolderPathname.
			FileSetItemStatusInfo info = new FileSetItem("file.txt").CheckStatus(folder);
			Assert.Equal(FileSetItemStatus.File, info.Status);
			Assert.Equal(Path.Combine(folder, "file.txt"), info.ResolvedPathname);
			Assert.Equal(folder, info.RelativeFolderPathname);
			Assert.Equal("File", info.StatusText);

			Assert.Equal(FileSetItemStatus.Folder, new FileSetItem(Path.Combine(folder, "sub")).CheckStatus(folder).Status);
			info = new FileSetItem("missing.txt").CheckStatus(folder);
			Assert.Equal(FileSetItemStatus.DoesntExist, info.Status);
			Assert.Equal("Doesn't exist", info.StatusText);

			// A wildcard is resolved against the base but keeps the WildcardSpec status.
			info = new FileSetItem("*.txt").CheckStatus(folder);
			Assert.Equal(FileSetItemStatus.WildcardSpec, info.Status);
			Assert.Equal(Path.Combine(folder, "*.txt"), info.ResolvedPathname);
		}

		[Fact]
		public void HelperConversions()
		{
			// Input is trimmed and case is ignored, and only "true" counts: "yes" is false. The
			// default applies only to an empty string, so "0" is false even with a true default,
			// and null throws.
			Assert.True(Helper.StringToBool(" TRUE "));
			Assert.False(Helper.StringToBool("yes"));
			Assert.True(Helper.StringToBool("", true));
			Assert.False(Helper.StringToBool("0", true));
			Assert.Throws<ArgumentNullException>(delegate { Helper.StringToBool(null); });

			Assert.Equal(-5, Helper.StringToInt32(" -5 ", 0));
			// A value outside the Int32 range falls back to the default, here 7.
			Assert.Equal(7, Helper.StringToInt32("3000000000", 7));
			// A thousands separator is accepted, while exponent notation falls back to the
			// default, here 9.
			Assert.Equal(1234.5, Helper.StringToDouble("1,234.5", 0));
			Assert.Equal(9, Helper.StringToDouble("1e3", 9));
			Assert.Equal(new Point(10, 20), Helper.StringToPoint("10, 20", Point.Empty));
			// A string with three parts isn't a point, so the default is returned.
			Assert.Equal(new Point(1, 1), Helper.StringToPoint("3,4,5", new Point(1, 1)));
			Assert.Equal(new Rectangle(1, 2, 3, 4), Helper.StringToRect("1,2,3,4"));
			// A negative width makes the result (-1, -1, 0, 0).
			Assert.Equal(new Rectangle(-1, -1, 0, 0), Helper.StringToRect("0,0,-5,10"));
			// Line breaks are normalized back to \n so the check passes on any platform.
			Assert.Equal("a\nb", Helper.ConvertNewLinesFromUnixToEnvironment("a\nb").Replace("\r\n", "\n"));
		}

		[Fact]
		public void HelperResolvesSpecialAndRelativePathnames()
		{
			string desktop = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory);
			string documents = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
			// The special-folder name is matched case-insensitively.
			Assert.Equal(Path.Combine(desktop, "x.txt"), Helper.ResolveSpecialPathname(@"%DESKTOP%\x.txt"));
			Assert.Equal(documents, Helper.ResolveSpecialPathname("%My Documents%"));
			// This form is returned unchanged.
			Assert.Equal("%desktop%/x", Helper.ResolveSpecialPathname("%desktop%/x"));
			// An empty string throws ArgumentOutOfRangeException, while whitespace alone throws
			// ArgumentException.
			Assert.Throws<ArgumentOutOfRangeException>(delegate { Helper.ResolveSpecialPathname(""); });
			Assert.Throws<ArgumentException>(delegate { Helper.ResolveSpecialPathname("   "); });

			string work = TestHost.NewTempFolder();
			// Relative names are resolved against the RuntimeServices folder, and ".." climbs one
			// level.
			Assert.Equal(Path.Combine(Path.GetDirectoryName(work), "out"),
				Helper.ResolveSpecialOrRelativePathname(Path.Combine("..", "out"), new RuntimeServices(work)));
			Assert.Equal(Path.Combine(work, "a"), Helper.ResolveSpecialOrRelativePathname("a", work));
			// A rooted name is returned as is. An empty base folder throws.
			Assert.Equal("/abs", Helper.ResolveSpecialOrRelativePathname("/abs", work));
			Assert.Throws<ArgumentOutOfRangeException>(delegate { Helper.ResolveSpecialOrRelativePathname("a", ""); });

			string created = Path.Combine(work, "new", "deeper");
			// Returns a non-null value when it creates the folder and null when the folder already
			// exists.
			Assert.NotNull(Helper.CreateFolderForFile(Path.Combine(created, "f.txt")));
			Assert.True(Directory.Exists(created));
			Assert.Null(Helper.CreateFolderForFile(Path.Combine(created, "f.txt")));
		}

		[Fact]
		public void LoaderCheckStatusReportsFailingChecks()
		{
			// The interface assembly is used as both the module assembly and the interface
			// assembly.
			string itf = Path.Combine(TestHost.BinFolder, "DataBatcherModuleItf.dll");
			List<string> results = new List<string>();
			PluginModuleLoader.CheckStatusFeedback feedback = delegate(int n, string activity, bool finished, string result)
			{
				if (finished)
					results.Add(n + " " + result);
			};
			bool ok;
			string text;

			PluginModuleLoader loader = new PluginModuleLoader();
			// A missing module file fails check 2 and skips the checks that depend on it. Check 10
			// fails because FileSet doesn't implement IModuleRuntime.
			loader.Initialize(itf + ".missing", "X", itf, "Callerel.DataBatcherModuleItf.FileSet", new ActivityLog());
			loader.CheckStatus(Guid.Empty, new Version(1, 0, 0, 0), "n", "d", true, true, false, feedback, out ok, out text);
			Assert.False(ok);
			Assert.StartsWith("There are problems with this plugin module", text);
			Assert.Equal(new[] {
				"1 OK", "2 FAILED.  File doesn't exist.", "3 OK", "4 OK", "5 SKIPPED", "6 OK", "7 SKIPPED", "8 OK",
				"9 SKIPPED", "10 FAILED.  The type doesn't implement interface 'Callerel.DataBatcherModuleItf.IModuleRuntime'.",
				"11 SKIPPED", "12 SKIPPED", "13 SKIPPED" }, results.ToArray());

			results.Clear();
			loader = new PluginModuleLoader();
			loader.Initialize(itf, "No.Such.Type", itf, "No.Such.Type", new ActivityLog());
			loader.CheckStatus(Guid.Empty, new Version(1, 0, 0, 0), "n", "d", true, true, false, feedback, out ok, out text);
			Assert.False(ok);
			// Index 6 holds check 7, which reports the missing type.
			Assert.Equal("7 FAILED.  Type 'No.Such.Type' doesn't exist in the assembly.", results[6]);

			ActivityLog log = new ActivityLog();
			loader = new PluginModuleLoader();
			// When loading fails, neither factory throws: each returns null and logs an ERROR
			// line.
			loader.Initialize(itf, "No.Such.Type", itf + ".missing", "X", log);
			Assert.Null(loader.NewConfigInstance());
			Assert.Contains("ERROR Failed to instantiate the configuration type.", log.Log);
			Assert.Null(loader.NewRuntimeInstance());
			Assert.True(log.Log.Exists(delegate(string line) { return line.StartsWith("ERROR Failed to load."); }));
		}

		/// <summary>
		/// Keeps the set's order, including duplicates, so tests can compare whole arrays.
		/// </summary>
		internal static string[] Pathnames(FileSet fileSet)
		{
			List<string> pathnames = new List<string>();
			foreach (FileSetItem item in fileSet)
				pathnames.Add(item.Pathname);
			return pathnames.ToArray();
		}
	}
}
