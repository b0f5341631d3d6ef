/*
 * Tests the FileSetUC control hosted on a shown form, driving it through its named child controls
 * the way a user would. It edits the FileSet it is given rather than a copy, and refuses
 * duplicates that differ only in case unless allowed. It stores pathnames under special folders as
 * tokens and hands its open-file dialog to its container before adding anything. Each test gets a
 * fresh form and control, and Dispose disposes the form.
 */
using System;
using System.IO;
using System.Windows.Forms;
using Callerel.DataBatcherModuleItf;
using Xunit;

namespace Callerel.Tests
{
	/// <summary>
	/// The file-set control's rules that the module dialogs rely on.
	/// </summary>
	public class FileSetUCTests : IDisposable
	{
		/// <summary>
		/// xUnit makes a new instance of the class for each test, so each test starts with its own
		/// form and empty control.
		/// </summary>
		private Form m_form = new Form();
		private FileSetUC m_control = new FileSetUC();

		public FileSetUCTests()
		{
			m_form.Controls.Add(m_control);
			m_form.Show();
		}

		public void Dispose()
		{
			m_form.Dispose();
		}

		private void AddTyped(string pathname)
		{
			// Types a pathname into the control's text box and presses Add.
			TestHost.Find<TextBox>(m_control, "pathnameTB").Text = pathname;
			TestHost.Click(m_control, "addBtn");
		}

		[Fact]
		public void EditsTheFileSetInPlace()
		{
			FileSet fileSet = new FileSet();
			fileSet.Add(new FileSetItem("first.txt"));
			m_control.UseFileSet(fileSet);
			AddTyped("*.png");
			// The control adds to the very FileSet passed to UseFileSet, so code that hands it a
			// set sees the change in that set.
			Assert.Same(fileSet, m_control.FileSet);
			Assert.Equal(new[] { "first.txt", "*.png" }, LibraryTests.Pathnames(fileSet));

			ListView items = TestHost.Find<ListView>(m_control, "itemsLV");
			// The third column describes the item; a pathname with * is shown as a wildcard
			// specification.
			Assert.Equal("Wildcard specification", items.Items[1].SubItems[2].Text);
			items.Items[1].Selected = true;
			// With item 1 selected, changing the checkbox changes that item's IncludeSubfolders at
			// once, without an Update click.
			TestHost.Find<CheckBox>(m_control, "includeSubfoldersCB").Checked = false;
			Assert.False(fileSet[1].IncludeSubfolders);

			TestHost.Find<TextBox>(m_control, "pathnameTB").Text = "*.bmp";
			TestHost.Click(m_control, "updateBtn");
			Assert.Equal("*.bmp", fileSet[1].Pathname);

			// Only item 0 is selected when Remove is clicked, so only first.txt goes.
			items.Items[0].Selected = true;
			items.Items[1].Selected = false;
			TestHost.Click(m_control, "removeBtn");
			Assert.Equal(new[] { "*.bmp" }, LibraryTests.Pathnames(fileSet));
		}

		[Fact]
		public void RefusesDuplicatesUnlessAllowed()
		{
			m_control.UseFileSet(new FileSet());
			m_control.AllowDuplicates = false;
			AddTyped("a.txt");
			string caption = null;
			m_control.MessageBoxCaption = "Caption";
			// A.TXT differs from a.txt only in case and is refused with a message box that carries
			// MessageBoxCaption; the first delegate records the caption and closes the box.
			TestHost.RunDialog(delegate(Form messageBox) { caption = messageBox.Text; messageBox.Close(); },
				delegate { AddTyped("A.TXT"); return 0; });
			Assert.Equal("Caption", caption);
			Assert.Equal(1, m_control.FileSet.Count);

			m_control.AllowDuplicates = true;
			// With duplicates allowed, the same A.TXT is added as a second item.
			AddTyped("A.TXT");
			Assert.Equal(2, m_control.FileSet.Count);
		}

		[Fact]
		public void StoresSpecialFolderPathnamesAsTokens()
		{
			string desktop = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory);
			m_control.UseFileSet(new FileSet());
			m_control.UseSpecialFolderPathnames = true;
			AddTyped(Path.Combine(desktop, "x.txt"));
			// A path under the desktop folder is stored as the %Desktop% token plus the rest with
			// a backslash, and Helper.ResolveSpecialPathname turns it back into the full path.
			Assert.Equal(@"%Desktop%\x.txt", m_control.FileSet[0].Pathname);
			Assert.Equal(Path.Combine(desktop, "x.txt"), Helper.ResolveSpecialPathname(m_control.FileSet[0].Pathname));

			m_control.UseSpecialFolderPathnames = false;
			m_control.AddFullPathnames = false;
			// With both options off, only the file name is stored.
			AddTyped(Path.Combine(desktop, "y.txt"));
			Assert.Equal("y.txt", m_control.FileSet[1].Pathname);
		}

		[Fact]
		public void AsksTheContainerBeforeAddingFiles()
		{
			Container container = new Container();
			m_control.UseFileSet(new FileSet());
			m_control.FileSetControlContainer = container;
			m_control.OpenFileDialogTitle = "Title";
			m_control.OpenFileDialogFilter = "Images|*.png|All|*.*";
			m_control.OpenFileDialogFilterIndex = 2;
			TestHost.Click(m_control, "addFilesBtn");
			Assert.NotNull(container.Dialog);
			Assert.Equal("Title", container.Dialog.Title);
			Assert.Equal("Images|*.png|All|*.*", container.Dialog.Filter);
			Assert.Equal(2, container.Dialog.FilterIndex);
			// The container receives the dialog already set up from the control's title, filter
			// and filter index, with multiple selection on; it returns false and nothing is added.
			Assert.True(container.Dialog.Multiselect);
			Assert.Equal(0, m_control.FileSet.Count);

			m_control.AddFilesButtonEnabled = false;
			Assert.False(TestHost.Find<Button>(m_control, "addFilesBtn").Enabled);
		}

		private class Container : IFileSetControlContainer
		{
			/// <summary>
			/// Records the dialog passed to OnAddFiles; every callback returns false or does
			/// nothing.
			/// </summary>
			public OpenFileDialog Dialog;

			public void OnItemsListEnter() { }
			public void OnItemsListLeave() { }
			public bool OnAddFolder(FolderBrowserDialog folderBrowserDialog) { return false; }

			public bool OnAddFiles(OpenFileDialog openFileDialog)
			{
				Dialog = openFileDialog;
				return false;
			}
		}
	}
}
