/*
 * Drives the file-and-folder step module through its runtime and its configuration dialogs, and
 * checks both the disk and the returned FileSet after each action. ActionXml and ActionsXml build
 * the step configuration as text. Make lays out files under a fresh work folder. Run wraps
 * incoming pathnames as items and passes them, with the XML, to TestHost.RunStep, and Relative
 * strips the work folder so results compare as short paths. Dialog tests go through
 * EditFirstAction, which opens the first action's own dialog, lets a delegate inspect and change
 * it, confirms both dialogs and returns the XML the step saved.
 */
using System;
using System.IO;
using System.Windows.Forms;
using Callerel.DataBatcherModuleItf;
using Xunit;

namespace Callerel.Tests
{
	public class FilesAndFoldersTests
	{
		/// <summary>
		/// Every TestHost call in this class names the module by this assembly file and namespace.
		/// </summary>
		private const string Dll = "Callerel.FilesAndFolders.dll";
		private const string Ns = "Callerel.FilesAndFolders";

		/// <summary>
		/// xUnit builds a new instance for each test, so each test gets its own folder. Each
		/// RuntimeServices is given this folder, and relative destinations such as "dest" end up
		/// inside it, which is what Relative relies on.
		/// </summary>
		private string m_work = TestHost.NewTempFolder();

		/// <summary>
		/// One action of the given kind, on the incoming FileSet or on the given items.
		/// </summary>
		internal static string ActionXml(string kind, string attributes, string options, params FileSetItem[] items)
		{
			// The FileSet exists only to serialize the given items into the Source element.
			FileSet fileSet = new FileSet();
			foreach (FileSetItem item in items)
				fileSet.Add(item);
			// IncomingFileSet is True exactly when no items are given, and the bool is
			// concatenated as "True" or "False". For example, ActionXml("Copy",
			// "OverwriteMode=\"Never\"", copy) gives <Action><Copy OverwriteMode="Never"><Source
			// IncomingFileSet="True">...</Source><Destination FolderPathname="dest"
			// /></Copy></Action>.
			return "<Action><" + kind + (attributes.Length > 0 ? " " + attributes : "") + "><Source IncomingFileSet=\"" + (items.Length == 0) + "\">" +
				fileSet.SaveToXmlDoc().OuterXml + "</Source>" + options + "</" + kind + "></Action>";
		}

		internal static string ActionsXml(params string[] actions)
		{
			// With no actions this still yields a valid, empty Actions element.
			return "<Actions Version=\"1.0\">" + String.Join("", actions) + "</Actions>";
		}

		/// <summary>
		/// Creates any missing parent folders first, so nested paths such as src/sub/b.txt can be
		/// written in one call, and returns the absolute pathname.
		/// </summary>
		private string Make(string relativePathname, string text)
		{
			string pathname = Path.Combine(m_work, relativePathname);
			Directory.CreateDirectory(Path.GetDirectoryName(pathname));
			File.WriteAllText(pathname, text);
			return pathname;
		}

		/// <summary>
		/// In LibraryTests the second FileSetItem flag maps to CreateAsFile and the third to
		/// IncludeSubfolders, so each incoming pathname is an item marked as a file with subfolders
		/// included. The step's result is returned as is, which is null when the configuration
		/// fails to load.
		/// </summary>
		private FileSet Run(string configXml, RuntimeServices services, params string[] incoming)
		{
			FileSet fileSet = new FileSet();
			foreach (string pathname in incoming)
				fileSet.Add(new FileSetItem(pathname, true, true));
			return TestHost.RunStep(Dll, Ns, configXml, fileSet, services);
		}

		private string[] Relative(FileSet fileSet)
		{
			string[] pathnames = LibraryTests.Pathnames(fileSet);
			for (int i = 0; i < pathnames.Length; i++)
				pathnames[i] = pathnames[i].Substring(m_work.Length + 1);
			return pathnames;
		}

		[Fact]
		public void CopiesWithEachOverwriteMode()
		{
			string source = Make(Path.Combine("src", "a.txt"), "new");
			Make(Path.Combine("src", "sub", "b.txt"), "b");
			string dest = Make(Path.Combine("dest", "a.txt"), "old");
			// Dating the destination a day ahead makes the source older than it, so IfLater must
			// skip the copy as well as Never.
			File.SetLastWriteTime(dest, DateTime.Now.AddDays(1));
			string copy = "<Destination FolderPathname=\"dest\" />";

			Run(ActionsXml(ActionXml("Copy", "OverwriteMode=\"Never\"", copy)), new RuntimeServices(m_work), source);
			Assert.Equal("old", File.ReadAllText(dest));
			Run(ActionsXml(ActionXml("Copy", "OverwriteMode=\"IfLater\"", copy)), new RuntimeServices(m_work), source);
			Assert.Equal("old", File.ReadAllText(dest));
			// Once the destination is back-dated, the source counts as later and IfLater
			// overwrites it.
			File.SetLastWriteTime(dest, DateTime.Now.AddDays(-1));
			Run(ActionsXml(ActionXml("Copy", "OverwriteMode=\"IfLater\"", copy)), new RuntimeServices(m_work), source);
			Assert.Equal("new", File.ReadAllText(dest));
			// Resetting the text makes it visible that Always overwrites regardless of dates.
			File.WriteAllText(dest, "old");
			FileSet result = Run(ActionsXml(ActionXml("Copy", "OverwriteMode=\"Always\"", copy)), new RuntimeServices(m_work), source);
			Assert.Equal("new", File.ReadAllText(dest));
			// The result lists the copy's pathname, not the source's.
			Assert.Equal(new[] { Path.Combine("dest", "a.txt") }, Relative(result));

			// A folder with its subfolders, a wildcard and a missing item.
			RuntimeServices services = new RuntimeServices(m_work);
			// Three items: the src folder with its subfolders, a top-level *.txt wildcard without
			// subfolders, and a relative item that doesn't exist.
			result = Run(ActionsXml(ActionXml("Copy", "", "<Destination FolderPathname=\"out\" />",
				new FileSetItem(Path.Combine(m_work, "src"), false, true),
				new FileSetItem(Path.Combine(m_work, "src", "*.txt"), true, false),
				new FileSetItem("missing.txt"))), services);
			Assert.Equal(new[] { Path.Combine("out", "a.txt"), Path.Combine("out", "sub", "b.txt"), Path.Combine("out", "a.txt") }, Relative(result));
			// A missing item is only logged: the step reports no error.
			Assert.Contains("Can't copy the item; its status indicates why not.", services.Log);
			Assert.False(services.HasErrors);
		}

		[Fact]
		public void CreatesMissingFilesAndFolders()
		{
			string existing = Make("there.txt", "x");
			RuntimeServices services = new RuntimeServices(m_work);
			// Items cover a new file, a new folder, an existing file and the work folder itself,
			// which already exists.
			FileSet result = Run(ActionsXml(ActionXml("Create", "", "",
				new FileSetItem(Path.Combine("new", "file.txt"), true, false),
				new FileSetItem(Path.Combine("new", "folder"), false, false),
				new FileSetItem(existing), new FileSetItem(m_work, false))), services);
			Assert.True(File.Exists(Path.Combine(m_work, "new", "file.txt")));
			Assert.True(Directory.Exists(Path.Combine(m_work, "new", "folder")));
			// Only what was actually created comes back. Items that already exist are logged and
			// left out.
			Assert.Equal(new[] { Path.Combine("new", "file.txt"), Path.Combine("new", "folder") }, Relative(result));
			// The folder item keeps CreateAsFile false in the result.
			Assert.False(result[1].CreateAsFile);
			Assert.Contains("This file already exists.", services.Log);
			Assert.Contains("This folder already exists.", services.Log);
		}

		[Fact]
		public void DeletesFilesFoldersAndWildcards()
		{
			string readOnly = Make("ro.txt", "x");
			// The read-only file is removed only because the action sets DeleteReadOnly.
			File.SetAttributes(readOnly, FileAttributes.ReadOnly);
			Make(Path.Combine("logs", "a.log"), "");
			Make(Path.Combine("logs", "deep", "b.log"), "");
			Make(Path.Combine("logs", "keep.txt"), "");
			Make(Path.Combine("tree", "sub", "c.txt"), "");

			// Without subfolders, the wildcard matches logs/a.log only.
			FileSet result = Run(ActionsXml(ActionXml("Delete", "", "<Options DeleteReadOnly=\"True\" />",
				new FileSetItem("ro.txt"), new FileSetItem(Path.Combine("logs", "*.log"), true, false))), new RuntimeServices(m_work));
			Assert.Equal(new[] { "ro.txt", Path.Combine("logs", "a.log") }, Relative(result));
			Assert.True(File.Exists(Path.Combine(m_work, "logs", "deep", "b.log")));

			// In this second run the wildcard includes subfolders, so it now reaches deep/b.log,
			// since a.log is already gone. The tree folder is removed together with its contents,
			// while keep.txt doesn't match and stays.
			result = Run(ActionsXml(ActionXml("Delete", "", "",
				new FileSetItem(Path.Combine("logs", "*.log"), true, true), new FileSetItem("tree", false, true))), new RuntimeServices(m_work));
			Assert.Equal(new[] { Path.Combine("logs", "deep", "b.log"), "tree" }, Relative(result));
			Assert.False(Directory.Exists(Path.Combine(m_work, "tree")));
			Assert.True(File.Exists(Path.Combine(m_work, "logs", "keep.txt")));
		}

		[Fact]
		public void SetsAndClearsAttributes()
		{
			string file = Make("a.txt", "x");
			// {0} fills ReadOnlyAttrib. The dialog test shows 1 as set (Checked), -1 as clear
			// (Unchecked) and 0 as leave unchanged (Indeterminate), and the other three attributes
			// here are left alone.
			string options = "<Options ChangeFiles=\"True\" ReadOnlyAttrib=\"{0}\" ArchiveAttrib=\"0\" SystemAttrib=\"0\" HiddenAttrib=\"0\" />";
			FileSet result = Run(ActionsXml(ActionXml("Attributes", "", String.Format(options, 1))), new RuntimeServices(m_work), file);
			Assert.True((File.GetAttributes(file) & FileAttributes.ReadOnly) != 0);
			Assert.Equal(new[] { "a.txt" }, Relative(result));

			RuntimeServices services = new RuntimeServices(m_work);
			// Read-only is already set, so nothing changes, the item is left out of the result,
			// and the reason is logged.
			result = Run(ActionsXml(ActionXml("Attributes", "", String.Format(options, 1))), services, file);
			Assert.Equal(0, result.Count);
			Assert.Contains("The attributes of '" + file + "' do not need to be changed.", services.Log);

			// The wildcard item is resolved against the work folder, and -1 clears the attribute.
			Run(ActionsXml(ActionXml("Attributes", "", String.Format(options, -1), new FileSetItem("*.txt", true, false))), new RuntimeServices(m_work));
			Assert.True((File.GetAttributes(file) & FileAttributes.ReadOnly) == 0);

			services = new RuntimeServices(m_work);
			// With all four attributes at 0 the action has nothing to do, and it logs that instead
			// of running.
			Run(ActionsXml(ActionXml("Attributes", "", String.Format(options, 0))), services, file);
			Assert.Contains("None of the 4 attributes are set to be changed.", services.Log);
		}

		[Fact]
		public void TouchesWithASetOrAShiftedDate()
		{
			string file = Make("a.txt", "x");
			string folder = Path.Combine(m_work, "f");
			Make(Path.Combine("f", "g", "b.txt"), "b");
			// The time of day is fixed here so the next run can show that SetTime False keeps it.
			File.SetLastWriteTime(file, new DateTime(2010, 6, 1, 8, 0, 0));
			// SetDate without SetTime replaces only the date, so the file keeps 08:00 on the new
			// day.
			FileSet result = Run(ActionsXml(ActionXml("Touch", "",
				"<Options IgnoreFolders=\"False\" TouchMode=\"SetSpecifiedDateTime\" SetDate=\"True\" Date=\"2020-03-05T00:00:00\" SetTime=\"False\" />")),
				new RuntimeServices(m_work), file, folder);
			Assert.Equal(new DateTime(2020, 3, 5, 8, 0, 0), File.GetLastWriteTime(file));
			// Folder f with subfolders yields both f and f/g as touched folders, while the file
			// b.txt inside g is not listed.
			Assert.Equal(new[] { "a.txt", "f", Path.Combine("f", "g") }, Relative(result));

			// A following step sees each touched folder once, without its subfolders.
			FileSet copied = TestHost.RunStep(Dll, Ns, ActionsXml(ActionXml("Copy", "", "<Destination FolderPathname=\"out\" />")), result, new RuntimeServices(m_work));
			// Copying f adds nothing of its own, and g contributes b.txt straight into out, not
			// into out/g.
			Assert.Equal(new[] { Path.Combine("out", "a.txt"), Path.Combine("out", "b.txt") }, Relative(copied));

			// The shift is applied to the current time stamp: 08:00 minus one day plus two hours
			// gives 10:00 on the previous day. The wildcard has no subfolders, so b.txt is
			// untouched.
			Run(ActionsXml(ActionXml("Touch", "", "<Options TouchMode=\"ModifyCurrentDateTime\" Days=\"-1\" Hours=\"2\" />",
				new FileSetItem("*.txt", true, false))), new RuntimeServices(m_work));
			Assert.Equal(new DateTime(2020, 3, 4, 10, 0, 0), File.GetLastWriteTime(file));

			RuntimeServices services = new RuntimeServices(m_work);
			// With no date set and no shift amounts, the action logs that it has nothing to do.
			Run(ActionsXml(ActionXml("Touch", "", "<Options TouchMode=\"ModifyCurrentDateTime\" />")), services, file);
			Assert.Contains("The current date/times are not going to be changed in any way.  There is nothing for this action to do.", services.Log);
		}

		[Fact]
		public void CopiesWebShortcutsAndLogsWhatCantBeMade()
		{
			// The content is a plain internet-shortcut file, which the action copies instead of
			// building a shell link.
			string url = Make("site.url", "[InternetShortcut]\nURL=http://localhost/\n");
			string file = Make("a.txt", "x");
			RuntimeServices services = new RuntimeServices(m_work);
			FileSet result = Run(ActionsXml(ActionXml("Shortcuts", "",
				"<Options PrefixShortcutNames=\"True\" CreateInSameLocation=\"False\" ShortcutLocation=\"links\" />")), services, url, url, file);
			Assert.Equal(new[] { Path.Combine("links", "site.url"), Path.Combine("links", "site (2).url") }, Relative(result));
			Assert.Equal(File.ReadAllText(url), File.ReadAllText(Path.Combine(m_work, "links", "site (2).url")));
			// Windows' shell object makes .lnk files; there is none here.
			Assert.Contains(services.Log, delegate(string line) { return line.StartsWith("ERROR Failed to create shortcut '" + Path.Combine(m_work, "links", "Shortcut to a.txt.lnk") + "'."); });
		}

		[Fact]
		public void AnUnknownActionMakesTheConfigurationInvalid()
		{
			RuntimeServices services = new RuntimeServices(m_work);
			// One unknown action among valid ones makes the whole configuration fail to load:
			// RunStep returns null and logs the count. The process isn't terminated while errors
			// aren't fatal.
			Assert.Null(Run(ActionsXml(ActionXml("Create", "", ""), "<Action><Shred /></Action>"), services));
			Assert.Contains("ERROR The configuration XML is invalid.  1 item(s) could not be loaded.", services.Log);
			Assert.False(services.Terminated);

			// With fatal errors, a wrong root element also terminates the run.
			services.ErrorsAreFatal = true;
			Assert.Null(Run("<Other/>", services));
			Assert.True(services.Terminated);

			// An empty configuration is not an error and yields an empty FileSet.
			Assert.Equal(0, Run("", new RuntimeServices(m_work)).Count);
		}

		[Fact]
		public void FindsTextInTheConfiguration()
		{
			IModuleConfig config = TestHost.NewConfig(Dll, Ns);
			ConfigServices services = new ConfigServices();
			string configXml = ActionsXml(ActionXml("Create", "", ""), ActionXml("Copy", "", "<Destination FolderPathname=\"backup\" />", new FileSetItem("photo.png")));
			// The search ignores case and matches attribute values, item pathnames and the action
			// summary text ("files to create" comes from the Create summary), but not action kinds
			// that are absent.
			Assert.True(config.FindInStepConfiguration("BACKUP", configXml, services));
			Assert.True(config.FindInStepConfiguration("photo", configXml, services));
			Assert.True(config.FindInStepConfiguration("files to create", configXml, services));
			Assert.False(config.FindInStepConfiguration("touch", configXml, services));
		}

		/// <summary>
		/// Opens the step's dialog, edits its first action in the action's own dialog, and
		/// returns the step's new configuration.
		/// </summary>
		internal static string EditFirstAction(string configXml, ConfigServices services, Action<Form> edit)
		{
			// The edit delegate goes to RunDialog together with one that clicks editBtn, which
			// opens the selected action's dialog. okBtn on the step dialog is clicked afterwards
			// so that the edited action is kept.
			return TestHost.ShowStepConfiguration(Dll, Ns, configXml, services, delegate(Form dialog)
			{
				TestHost.Find<ListView>(dialog, "actionsLV").Items[0].Selected = true;
				TestHost.RunDialog(edit, delegate { TestHost.Click(dialog, "editBtn"); return 0; });
				TestHost.Click(dialog, "okBtn");
			});
		}

		[Fact]
		public void ConfigDialogAddsEditsAndRemovesActions()
		{
			ConfigServices services = new ConfigServices();
			// Indexed by list position after the removal: position 0 is the kept Create, and
			// positions 1 to 6 follow the order of kindCombo.
			string[] names = { "Create Files", "Copy Files", "Create Files", "Delete Files", "Create Shortcuts to Files", "Change Attributes of Files", "Touch Files" };
			string result = TestHost.ShowStepConfiguration(Dll, Ns, ActionsXml(ActionXml("Create", "", ""), ActionXml("Delete", "", "")), services, delegate(Form dialog)
			{
				ListView actions = TestHost.Find<ListView>(dialog, "actionsLV");
				Assert.Equal("Files to create = files supplied by the previous step.", actions.Items[0].SubItems[1].Text);
				// Removing the second item deletes the Delete action and leaves one.
				actions.Items[1].Selected = true;
				TestHost.Click(dialog, "removeBtn");
				// Each kind is added through its own dialog.
				for (int kind = 0; kind < 6; kind++)
				{
					TestHost.Find<ComboBox>(dialog, "kindCombo").SelectedIndex = kind;
					TestHost.RunDialog(delegate(Form actionDialog)
					{
						// Only the Copy dialog gets a destination filled in.
						if (kind == 0)
							TestHost.Find<TextBox>(actionDialog, "destinationPathTB").Text = "backup";
						TestHost.Click(actionDialog, "okBtn");
					}, delegate { TestHost.Click(dialog, "addBtn"); return 0; });
					// Each new action is appended, so kind k lands at position k + 1.
					Assert.Equal(names[kind + 1], actions.Items[kind + 1].Text);
				}
				TestHost.Click(dialog, "helpBtn");
				TestHost.Click(dialog, "okBtn");
			});
			// The help button asks for one page, named for the step dialog.
			Assert.Equal(new[] { "FilesAndFoldersModule_ConfigDlg" }, services.HelpPages.ToArray());
			Assert.StartsWith("<Actions Version=\"1.0\"><Action><Create>", result);
			// A Copy action added through its dialog defaults to OverwriteMode Always and to the
			// incoming FileSet.
			Assert.Contains("</Create></Action><Action><Copy OverwriteMode=\"Always\"><Source IncomingFileSet=\"True\">", result);
			Assert.Contains("<Destination FolderPathname=\"backup\" /></Copy></Action><Action><Create>", result);
			Assert.Contains("</Attributes></Action><Action><Touch>", result);
		}

		[Fact]
		public void CopyDialogReturnsWhatItShows()
		{
			// Switching to the incoming FileSet keeps the listed items in the XML: the expected
			// text differs only in IncomingFileSet and OverwriteMode.
			string result = EditFirstAction(ActionsXml(ActionXml("Copy", "OverwriteMode=\"Never\"", "<Destination FolderPathname=\"dest\" />", new FileSetItem("a.txt"))),
				new ConfigServices(), delegate(Form dialog)
			{
				Assert.True(TestHost.Find<RadioButton>(dialog, "sourceFilesRB").Checked);
				Assert.True(TestHost.Find<RadioButton>(dialog, "overwriteNeverRB").Checked);
				Assert.Equal("dest", TestHost.Find<TextBox>(dialog, "destinationPathTB").Text);
				Assert.Equal("a.txt", TestHost.Find<FileSetUC>(dialog, "sourceFileSetUC").FileSet[0].Pathname);
				TestHost.Find<RadioButton>(dialog, "overwriteIfLaterRB").Checked = true;
				TestHost.Find<RadioButton>(dialog, "incomingFileSetRB").Checked = true;
				TestHost.Click(dialog, "okBtn");
			});
			Assert.Equal(ActionsXml(ActionXml("Copy", "OverwriteMode=\"IfLater\"", "<Destination FolderPathname=\"dest\" />", new FileSetItem("a.txt")))
				.Replace("IncomingFileSet=\"False\"", "IncomingFileSet=\"True\""), result);
		}

		[Fact]
		public void ShortcutsDialogReturnsWhatItShows()
		{
			string options = "<Options IgnoreFiles=\"False\" IgnoreFolders=\"True\" PrefixShortcutNames=\"True\" CreateInSameLocation=\"False\" ShortcutLocation=\"links\" />";
			string result = EditFirstAction(ActionsXml(ActionXml("Shortcuts", "", options)), new ConfigServices(), delegate(Form dialog)
			{
				Assert.True(TestHost.Find<CheckBox>(dialog, "ignoreFoldersCB").Checked);
				Assert.True(TestHost.Find<CheckBox>(dialog, "prefixNamesCB").Checked);
				Assert.Equal("links", TestHost.Find<TextBox>(dialog, "locationTB").Text);
				TestHost.Find<CheckBox>(dialog, "ignoreFilesCB").Checked = true;
				TestHost.Find<RadioButton>(dialog, "createInSameLocationRB").Checked = true;
				TestHost.Click(dialog, "okBtn");
			});
			// Only the two changed attributes differ, and attribute order is preserved on save.
			Assert.Equal(ActionsXml(ActionXml("Shortcuts", "", options.Replace("IgnoreFiles=\"False\"", "IgnoreFiles=\"True\"")
				.Replace("CreateInSameLocation=\"False\"", "CreateInSameLocation=\"True\""))), result);
		}

		[Fact]
		public void TouchDialogReturnsWhatItShows()
		{
			// ModifyCurrentDateTime shows as changePreviousRB. The fractional Days value has to
			// round-trip unchanged as text.
			string options = "<Options IgnoreFiles=\"False\" IgnoreFolders=\"True\" TouchModified=\"True\" TouchCreated=\"False\" TouchAccessed=\"True\" " +
				"TouchMode=\"ModifyCurrentDateTime\" SetDate=\"True\" Date=\"2020-03-05T00:00:00\" SetTime=\"False\" Time=\"2020-01-01T14:30:00\" " +
				"Days=\"1.5\" Hours=\"-2\" Minutes=\"0\" Seconds=\"0\" />";
			string result = EditFirstAction(ActionsXml(ActionXml("Touch", "", options)), new ConfigServices(), delegate(Form dialog)
			{
				// The group box title is set for the action kind, here Touch.
				Assert.Equal("Files to touch", TestHost.Find<GroupBox>(dialog, "groupBox1").Text);
				Assert.True(TestHost.Find<RadioButton>(dialog, "changePreviousRB").Checked);
				Assert.Equal("1.5", TestHost.Find<TextBox>(dialog, "daysTB").Text);
				Assert.True(TestHost.Find<CheckBox>(dialog, "touchAccessedCB").Checked);
				TestHost.Find<TextBox>(dialog, "minutesTB").Text = "30";
				TestHost.Click(dialog, "okBtn");
			});
			Assert.Equal(ActionsXml(ActionXml("Touch", "", options.Replace("Minutes=\"0\"", "Minutes=\"30\""))), result);
		}
	
		[Fact]
		public void CreateDialogReturnsWhatItShows()
		{
			ConfigServices services = new ConfigServices();
			// addBtn appends the text in pathnameTB as a new item with default flags, after the
			// existing folder item.
			string result = EditFirstAction(ActionsXml(ActionXml("Create", "", "", new FileSetItem("new", false, false))), services, delegate(Form dialog)
			{
				Assert.True(TestHost.Find<RadioButton>(dialog, "sourceFilesRB").Checked);
				Assert.Equal("new", TestHost.Find<FileSetUC>(dialog, "sourceFileSetUC").FileSet[0].Pathname);
				TestHost.Find<TextBox>(dialog, "pathnameTB").Text = "more.txt";
				TestHost.Click(dialog, "addBtn");
				TestHost.Click(dialog, "helpBtn");
				TestHost.Click(dialog, "okBtn");
			});
			Assert.Equal(ActionsXml(ActionXml("Create", "", "", new FileSetItem("new", false, false), new FileSetItem("more.txt"))), result);
			// This dialog's help button asks for its own page.
			Assert.Equal(new[] { "FilesAndFoldersModule_CreateActionDlg" }, services.HelpPages.ToArray());
		}

		[Fact]
		public void DeleteDialogReturnsWhatItShows()
		{
			// Clearing the force box writes DeleteReadOnly False, and the items stay while the
			// source switches to incoming.
			string result = EditFirstAction(ActionsXml(ActionXml("Delete", "", "<Options DeleteReadOnly=\"True\" />", new FileSetItem("old"))), new ConfigServices(), delegate(Form dialog)
			{
				Assert.True(TestHost.Find<CheckBox>(dialog, "forceDeleteCB").Checked);
				TestHost.Find<CheckBox>(dialog, "forceDeleteCB").Checked = false;
				TestHost.Find<RadioButton>(dialog, "incomingFileSetRB").Checked = true;
				TestHost.Click(dialog, "okBtn");
			});
			Assert.Equal(ActionsXml(ActionXml("Delete", "", "<Options DeleteReadOnly=\"False\" />", new FileSetItem("old")))
				.Replace("IncomingFileSet=\"False\"", "IncomingFileSet=\"True\""), result);
		}

		[Fact]
		public void AttributesDialogShowsTheThreeStates()
		{
			// ChangeFiles False selects foldersRB, and each attribute value maps onto a
			// three-state check box.
			string options = "<Options ChangeFiles=\"False\" ReadOnlyAttrib=\"1\" ArchiveAttrib=\"-1\" SystemAttrib=\"0\" HiddenAttrib=\"1\" />";
			string result = EditFirstAction(ActionsXml(ActionXml("Attributes", "", options)), new ConfigServices(), delegate(Form dialog)
			{
				Assert.True(TestHost.Find<RadioButton>(dialog, "foldersRB").Checked);
				Assert.Equal(CheckState.Checked, TestHost.Find<CheckBox>(dialog, "readOnlyCB").CheckState);
				Assert.Equal(CheckState.Unchecked, TestHost.Find<CheckBox>(dialog, "archiveCB").CheckState);
				Assert.Equal(CheckState.Indeterminate, TestHost.Find<CheckBox>(dialog, "systemCB").CheckState);
				TestHost.Find<RadioButton>(dialog, "filesRB").Checked = true;
				TestHost.Find<CheckBox>(dialog, "readOnlyCB").CheckState = CheckState.Indeterminate;
				TestHost.Find<CheckBox>(dialog, "systemCB").CheckState = CheckState.Unchecked;
				TestHost.Find<CheckBox>(dialog, "hiddenCB").CheckState = CheckState.Checked;
				TestHost.Click(dialog, "okBtn");
			});
			// After the edits the values read back as Indeterminate to 0, Unchecked to -1 and
			// Checked to 1, and filesRB turns ChangeFiles to True.
			Assert.Equal(ActionsXml(ActionXml("Attributes", "",
				"<Options ChangeFiles=\"True\" ReadOnlyAttrib=\"0\" ArchiveAttrib=\"-1\" SystemAttrib=\"-1\" HiddenAttrib=\"1\" />")), result);
		}
	}
}
