/*
 * Deletes files, folders or wildcard matches, taken either from the file set passed in by the
 * previous step or from the action's own stored file set, and adds each deleted pathname to the
 * outgoing file set. Load and Save map the three settings to and from a Delete element with Source
 * and Options children, and Clone copies them. Execute picks the source set, opens a log activity
 * and hands off to DeleteItemsInFileSet. That method resolves each item's status against the work
 * folder and dispatches to DeleteFile, DeleteFolder or DeleteWildcard. Failures are logged through
 * the runtime services, and the job is terminated when errors are treated as fatal.
 */
using System;
using System.Text;
using System.IO;
using System.Xml;

using Callerel.DataBatcherModuleItf;

namespace Callerel.FilesAndFolders
{
  /// <summary>
  /// Implements the "Delete" action type.
  /// </summary>
  internal class DeleteAction : Action
  {
    #region Internal data

    /// <summary>
    /// When true, Execute deletes the incoming set and ignores m_sourceFileSet; the constructor
    /// makes this the default.
    /// </summary>
    private bool m_sourceIncomingFileSet;
    private FileSet m_sourceFileSet;
    /// <summary>
    /// When true, the ReadOnly attribute is cleared before deleting, so read-only files don't make
    /// the delete fail.
    /// </summary>
    private bool m_forceDeleteReadOnlyFiles;

    #endregion

    #region Construction

    public DeleteAction()
    {
      m_sourceIncomingFileSet = true;
      m_sourceFileSet = new FileSet();
      m_forceDeleteReadOnlyFiles = false;
    }

    #endregion

    #region Public properties

    public override string Name
    {
      get { return "Delete Files"; }
    }

    public override string Data
    {
      get
      {
        StringBuilder sb = new StringBuilder();

        // The description shows only the source and the item count, never pathnames; a stored set
        // of 3 items gives "Files to delete = 3 file items."
        if (m_sourceIncomingFileSet)
          sb.Append("Files to delete = files supplied by the previous step.");
        else if (m_sourceFileSet.Count == 1)
          sb.Append("Files to delete = 1 file item.");
        else
          sb.Append(String.Format(
              System.Globalization.CultureInfo.CurrentCulture,
              "Files to delete = {0} file items.",
              m_sourceFileSet.Count));

        return sb.ToString();
      }
    }

    public bool SourceIncomingFileSet
    {
      get { return m_sourceIncomingFileSet; }
      set { m_sourceIncomingFileSet = value; }
    }

    public FileSet SourceFileSet
    {
      get { return m_sourceFileSet; }

      set
      {
        // Rejecting null keeps m_sourceFileSet non-null, which Find, Clone and Execute use without
        // checking.
        if (value == null)
          throw new FilesAndFoldersException(
              "Property 'SourceFileSet' must not be set to null.");

        m_sourceFileSet = value;
      }
    }

    public bool ForceDeleteReadOnlyFiles
    {
      get { return m_forceDeleteReadOnlyFiles; }
      set { m_forceDeleteReadOnlyFiles = value; }
    }

    #endregion

    #region Public methods

    /// <summary>
    /// A missing Source element throws, but Options is optional. If DataBatcherFileSet is absent,
    /// the stored set is reset rather than keeping items from an earlier load.
    /// </summary>
    public override void Load(XmlElement delete)
    {
      // Load the source of the pathnames to be deleted.

      XmlNode node = delete.SelectSingleNode("Source");

      XmlElement source = node as XmlElement;
      if (source == null)
        throw new FilesAndFoldersException("The 'Source' XML element is missing.");

      m_sourceIncomingFileSet = Helper.StringToBool(
          source.GetAttribute("IncomingFileSet"));

      node = source.SelectSingleNode("DataBatcherFileSet");

      XmlElement fileSetElem = node as XmlElement;
      if (fileSetElem == null)
        m_sourceFileSet.Reset();
      else
      {
        try
        {
          // The file set loads from XML text, so the element's OuterXml is passed. Any failure is
          // rethrown as a FilesAndFoldersException carrying the inner message.
          m_sourceFileSet.Load(fileSetElem.OuterXml);
        }
        catch (Exception ex)
        {
          throw new FilesAndFoldersException(
              "Failed to load the source FileSet.  " + ex.Message);
        }
      }

      // Load the options.

      m_forceDeleteReadOnlyFiles = false;

      // The option was reset to false just above, so a definition without Options doesn't keep a
      // true value from a previous load.
      node = delete.SelectSingleNode("Options");

      XmlElement options = node as XmlElement;
      if (options != null)
        m_forceDeleteReadOnlyFiles = Helper.StringToBool(
            options.GetAttribute("DeleteReadOnly"));
    }

    /// <summary>
    /// Writes the same shape that Load reads: Delete under the action element, Source holding the
    /// file set XML plus IncomingFileSet, and Options holding DeleteReadOnly.
    /// </summary>
    public override void Save(XmlDocument doc, XmlElement action)
    {
      XmlElement delete = doc.CreateElement("Delete");
      action.AppendChild(delete);

      // Save the source of the pathnames to be deleted.

      XmlElement source = doc.CreateElement("Source");
      delete.AppendChild(source);

      XmlElement options = doc.CreateElement("Options");
      delete.AppendChild(options);

      // Source

      // Save the FileSet.
      source.InnerXml = m_sourceFileSet.SaveToXmlDoc().OuterXml;

      // Boolean values are written with bool.ToString, giving "True" or "False".
      XmlAttribute incomingFileSet = doc.CreateAttribute("IncomingFileSet");
      incomingFileSet.Value = m_sourceIncomingFileSet.ToString();
      source.Attributes.Append(incomingFileSet);

      // Options

      XmlAttribute deleteReadOnly = doc.CreateAttribute("DeleteReadOnly");
      deleteReadOnly.Value = m_forceDeleteReadOnlyFiles.ToString();
      options.Attributes.Append(deleteReadOnly);
    }

    /// <summary>
    /// Name and Data are matched ignoring case under the invariant culture, and pathnames ignoring
    /// case ordinally. Only the stored set is searched, even when the action is set to use the
    /// incoming set. The first match returns true.
    /// </summary>
    public override bool Find(string searchText)
    {
      // Does the action name contain the search text?
      if (Name.IndexOf(searchText, StringComparison.InvariantCultureIgnoreCase) >= 0)
        return true;

      // Does the a description of the action data contain the search text?
      if (Data.IndexOf(searchText, StringComparison.InvariantCultureIgnoreCase) >= 0)
        return true;

      // Do the pathnames to be deleted contain the search text?
      foreach (FileSetItem fsi in m_sourceFileSet)
        if (fsi.Pathname.IndexOf(searchText, StringComparison.OrdinalIgnoreCase) >= 0)
          return true;

      return false;
    }

    public override Action Clone()
    {
      DeleteAction copy = new DeleteAction();

      copy.m_sourceIncomingFileSet = m_sourceIncomingFileSet;
      // The stored set is cloned rather than its reference assigned, so the copy's set is a
      // separate object.
      copy.m_sourceFileSet = m_sourceFileSet.Clone();
      copy.m_forceDeleteReadOnlyFiles = m_forceDeleteReadOnlyFiles;

      return copy;
    }

    public override void Execute(IModuleRuntimeServices services,
        FileSet incomingFS, FileSet outgoingFS)
    {
      FileSet sourceFS;
      // The same flag also picks which log message is written below.
      if (m_sourceIncomingFileSet)
        sourceFS = incomingFS;
      else
        sourceFS = m_sourceFileSet;

      services.Progress("Deleting files");
      services.StartLogActivity("Deleting files");

      if (m_sourceIncomingFileSet)
        services.LogMessage(String.Format(
            System.Globalization.CultureInfo.InvariantCulture,
            "Source = incoming FileSet, containing {0} items.",
            sourceFS.Count));
      else
        services.LogMessage(String.Format(
            System.Globalization.CultureInfo.InvariantCulture,
            "Source = in-step FileSet, containing {0} items.",
            sourceFS.Count));

      // The empty case closes the activity itself and returns before the try, so EndLogActivity
      // runs exactly once on every path.
      if (sourceFS.Count == 0)
      {
        services.LogMessage("There are no items in source FileSet to be deleted.");
        services.EndLogActivity();
        return;
      }

      // The finally closes the activity opened above even if deletion throws.
      try
      {
        DeleteItemsInFileSet(sourceFS, outgoingFS, services);
      }
      finally
      {
        services.EndLogActivity();
      }
    }

    #endregion

    #region Private methods

    private void DeleteItemsInFileSet(FileSet sourceFS,
        FileSet outgoingFS, IModuleRuntimeServices services)
    {
      // Cancellation is checked before each item, and items already deleted stay deleted. Each
      // item gets its own nested log activity numbered from 1, so index 0 is logged as "Item #1".
      for (int i = 0; i < sourceFS.Count; ++i)
      {
        if (services.IsCancelledOrTerminated)
          break;

        FileSetItem fsi = sourceFS[i];

        services.StartLogActivity(String.Format(
            System.Globalization.CultureInfo.InvariantCulture,
            "Item #{0}",
            i + 1));

        services.LogMessage(String.Format(
            System.Globalization.CultureInfo.InvariantCulture,
            "Pathname = '{0}'",
            ((fsi.Pathname.Length == 0) ? "<empty>" : fsi.Pathname)));

        try
        {
          // The status is checked against the work folder pathname. The resolved pathname, not
          // fsi.Pathname, is what gets deleted and added to the outgoing set.
          FileSetItemStatusInfo fsisi = fsi.CheckStatus(services.WorkFolderPathname);
          string resolvedPathname = fsisi.ResolvedPathname;

          if (resolvedPathname != fsi.Pathname)
            services.LogMessage(String.Format(
                System.Globalization.CultureInfo.InvariantCulture,
                "Resolved the item's pathname to '{0}'.",
                resolvedPathname));

          services.LogMessage("Status = " + fsisi.StatusText);

          switch (fsisi.Status)
          {
            case FileSetItemStatus.File:
              DeleteFile(resolvedPathname, outgoingFS, services);
              break;

            case FileSetItemStatus.Folder:
              DeleteFolder(resolvedPathname, fsi.IncludeSubfolders,
                  outgoingFS, services);
              break;

            case FileSetItemStatus.WildcardSpec:
              DeleteWildcard(resolvedPathname, fsi.IncludeSubfolders,
                  outgoingFS, services);
              break;

            // Any other status is only logged, with no error message and no termination.
            default:
              services.LogMessage("Can't delete the item; its status indicates why not.");
              break;
          }
        }
        finally
        {
          // Closes the per-item activity even when a delete throws, keeping log nesting balanced.
          services.EndLogActivity();
        }
      }
    }

    /// <summary>
    /// Returns false after logging the error and terminating the job when errors are fatal. The
    /// pathname is added to outgoingFS only after a successful delete.
    /// </summary>
    private bool DeleteFile(string pathname, FileSet outgoingFS,
        IModuleRuntimeServices services)
    {
      try
      {
        FileInfo fi = new FileInfo(pathname);

        // Without the option, a read-only file makes Delete throw, and the exception ends up in
        // the catch below.
        if (m_forceDeleteReadOnlyFiles &&
            ((fi.Attributes & FileAttributes.ReadOnly) != 0))
        {
          fi.Attributes &= ~FileAttributes.ReadOnly;
        }

        fi.Delete();
        services.LogMessage(String.Format(
            System.Globalization.CultureInfo.InvariantCulture,
            "Deleted '{0}'.",
            pathname));

        outgoingFS.Add(new FileSetItem(pathname));
        services.LogMessage("File pathname added to the step's outgoing FileSet.");

        return true;
      }
      catch (Exception ex)
      {
        services.LogErrorMessage("Failed to delete the file.  " + ex.Message);

        if (services.TreatErrorsAsFatal)
          services.TerminateJob();

        return false;
      }
    }

    /// <summary>
    /// includeSubfolders is passed to DirectoryInfo.Delete as its recursive flag, so with false a
    /// folder that isn't empty fails to delete and is logged as an error.
    /// </summary>
    private bool DeleteFolder(string pathname, bool includeSubfolders,
        FileSet outgoingFS, IModuleRuntimeServices services)
    {
      try
      {
        DirectoryInfo di = new DirectoryInfo(pathname);

        // Clears ReadOnly on the contained files only, not on the folders themselves.
        if (m_forceDeleteReadOnlyFiles)
          ClearReadOnlyAttrib(di, includeSubfolders);

        di.Delete(includeSubfolders);
        services.LogMessage(String.Format(
            System.Globalization.CultureInfo.InvariantCulture,
            "Deleted '{0}'.",
            pathname));

        outgoingFS.Add(new FileSetItem(pathname, false, includeSubfolders));
        services.LogMessage("Folder pathname added to the step's outgoing FileSet.");

        return true;
      }
      catch (Exception ex)
      {
        services.LogErrorMessage("Failed to delete the folder.  " + ex.Message);

        if (services.TreatErrorsAsFatal)
          services.TerminateJob();

        return false;
      }
    }

    /// <summary>
    /// For example, "C:\Data\*.tmp" splits into folder "C:\Data" and spec "*.tmp". GetFiles matches
    /// the spec in that folder only, and subfolders are handled by recursing with the same spec
    /// appended to each subfolder path. Each file goes through DeleteFile, which catches its own
    /// errors, so one failed file doesn't stop the loop. A failure while listing a folder lands in
    /// the catch here and ends the work at that level.
    /// </summary>
    private void DeleteWildcard(string wildcard, bool includeSubfolders,
        FileSet outgoingFS, IModuleRuntimeServices services)
    {
      try
      {
        // Split the wildcard into a complete folder path
        // and a filename specification.

        string folderPath = Path.GetDirectoryName(wildcard);
        string filenameSpec = Path.GetFileName(wildcard);

        DirectoryInfo di = new DirectoryInfo(folderPath);

        FileInfo[] fiArray = di.GetFiles(filenameSpec);

        foreach (FileInfo fi in fiArray)
        {
          // Returning here also skips the subfolder pass below.
          if (services.IsCancelledOrTerminated)
            return;

          DeleteFile(fi.FullName, outgoingFS, services);
        }

        if (!includeSubfolders)
          return; // No more work to do.

        DirectoryInfo[] diArray = di.GetDirectories();

        foreach (DirectoryInfo diSub in diArray)
        {
          if (services.IsCancelledOrTerminated)
            break;

          // Passes true so every deeper level keeps recursing as well.
          DeleteWildcard(Path.Combine(diSub.FullName, filenameSpec),
              true, outgoingFS, services);
        }
      }
      catch (Exception ex)
      {
        // The message doesn't say which files were already deleted; those were logged and added to
        // outgoingFS one by one.
        services.LogErrorMessage(
            "Failed to delete all the files indicated by the wildcard specification.  " +
            ex.Message);

        if (services.TreatErrorsAsFatal)
          services.TerminateJob();
      }
    }

    /// <summary>
    /// Exceptions are swallowed, so a partly cleared tree still goes on to DeleteFolder, and any
    /// remaining read-only file then makes that delete fail and get logged.
    /// </summary>
    private void ClearReadOnlyAttrib(DirectoryInfo di, bool includeSubfolders)
    {
      try
      {
        // Clear attributes in the files contained within the folder.

        FileInfo[] fiArray = di.GetFiles();
        foreach (FileInfo fi in fiArray)
        {
          // Only files that are actually read-only are touched, so other attribute bits stay as
          // they were.
          if ((fi.Attributes & FileAttributes.ReadOnly) != 0)
            fi.Attributes &= ~FileAttributes.ReadOnly;
        }

        if (!includeSubfolders)
          return; // No more work to do.

        // Clear attributes in the subfolders.

        DirectoryInfo[] diArray = di.GetDirectories();

        foreach (DirectoryInfo diSub in diArray)
          ClearReadOnlyAttrib(diSub, true);
      }
      catch
      {
        // Ignore exceptions.
      }
    }
    #endregion
  }
}
