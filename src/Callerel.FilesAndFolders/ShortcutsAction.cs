/*
 * Configures and runs a batch step that makes Windows shortcuts to the files and folders in a
 * FileSet. The step's settings live in private fields, set through properties or read from XML by
 * Load, written back by Save, and copied by Clone. Execute picks the source FileSet, resolves the
 * folder for the shortcuts and hands each item to CreateShortcutsToItemsInFileSet. That method
 * checks each item's status and calls CreateShortcutToPath, which picks a free name and either
 * builds a .lnk through the WScript.Shell COM object or copies a .url file. Each shortcut that is
 * created is added to the outgoing FileSet, and failures are logged, ending the job when the
 * services treat errors as fatal.
 */
using System;
using System.Globalization;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text;
using System.Xml;
using Callerel.DataBatcherModuleItf;

namespace Callerel.FilesAndFolders
{
    internal class ShortcutsAction : Action
    {
        /// <summary>
        /// These defaults match the ones Load restores before it reads Options, so a new step and a
        /// step loaded without an Options element behave alike.
        /// </summary>
        public ShortcutsAction()
        {
            m_sourceIncomingFileSet = true;
            m_sourceFileSet = new FileSet();
            m_ignoreFiles = false;
            m_ignoreFolders = false;
            m_prefixShortcutNames = false;
            m_createInSameLocation = true;
            m_shortcutLocation = "";
        }
        //
        // Action
        //
        public override string Name { get { return "Create Shortcuts to Files"; } }
        /// <summary>
        /// Builds the one-line summary that Find also searches; for example, an in-step FileSet of
        /// 3 items gives "Files to create shortcuts to = 3 file items."
        /// </summary>
        public override string Data
        {
            get
            {
                StringBuilder data = new StringBuilder();

                if (m_sourceIncomingFileSet == true)
                {
                    data.Append("Files to create shortcuts to = files supplied by the previous step.");
                }
                else
                {
                    // A count of exactly 1 gets the singular wording; 0 and every other count use
                    // the formatted plural text.
                    if (m_sourceFileSet.Count == 1) data.Append("Files to create shortcuts to = 1 file item.");
                    else data.Append(String.Format(CultureInfo.CurrentCulture, "Files to create shortcuts to = {0} file items.", m_sourceFileSet.Count));
                }

                return data.ToString();
            }
        }
        //
        // SourceIncomingFileSet
        //
        // bool; true (default) if the source FileSet is whatever the step
        // receives from the previous step; false if the
        // source FileSet is m_sourceFileSet member.
        //
        public bool SourceIncomingFileSet
        {
            get { return m_sourceIncomingFileSet; }
            set { m_sourceIncomingFileSet = value; }
        }

        //
        // SourceFileSet
        //
        // source FileSet holder
        //
        public FileSet SourceFileSet
        {
            get { return m_sourceFileSet; }
            set
            {
                // Refusing null here, with the constructor's new FileSet, lets Find, Save and
                // Execute use m_sourceFileSet without a null check.
                if (value == null) throw new FilesAndFoldersException("Property 'SourceFileSet' must not be set to null.");
                m_sourceFileSet = value;
            }
        }
        //
        // IgnoreFiles
        public bool IgnoreFiles { get { return (m_ignoreFiles); } set { m_ignoreFiles = value; } }
        // IgnoreFolders
        public bool IgnoreFolders { get { return (m_ignoreFolders); } set { m_ignoreFolders = value; } }
        // PrefixShortcutNames
        public bool PrefixShortcutNames { get { return (m_prefixShortcutNames); } set { m_prefixShortcutNames = value; } }
        // CreateInSameLocation
        public bool CreateInSameLocation { get { return (m_createInSameLocation); } set { m_createInSameLocation = value; } }
        // ShortcutLocation
        public string ShortcutLocation
        {
            get
            {
                // The setter stores whatever it is given, null included, so the getter turns null
                // into "" for Find and Execute, which call Length and IndexOf on it.
                return (m_shortcutLocation != null) ? m_shortcutLocation : "";
            }
            set
            {
                m_shortcutLocation = value;
            }
        }

        //
        // Load
        //
        public override void Load(XmlElement shortcuts)
        {
            // Get all that we need: Source options; FileSet.
            XmlNode sourceNode = shortcuts.SelectSingleNode("Source");
            XmlElement source;
            // Source is the only required element; without it Load throws before any field has
            // been changed.
            if (sourceNode is XmlElement) source = (XmlElement)sourceNode;
            else throw new FilesAndFoldersException("The 'Source' XML element is missing.");

            m_sourceIncomingFileSet = Helper.StringToBool(source.GetAttribute("IncomingFileSet"));

            // DataBatcherFileSet is optional. Load reuses the existing FileSet object, so when the
            // element is absent Reset is called to drop items left from an earlier configuration.
            sourceNode = source.SelectSingleNode("DataBatcherFileSet");
            XmlElement srcFS;
            if (sourceNode is XmlElement)
            {
                srcFS = (XmlElement)sourceNode;
                try
                {
                    m_sourceFileSet.Load(srcFS.OuterXml);
                }
                catch (Exception ex)
                {
                    // Only the inner exception's message is kept, appended to the step's own text.
                    throw new FilesAndFoldersException("Failed to load the source FileSet.  " + ex.Message);
                }
            }
            else
            {
                m_sourceFileSet.Reset();
            }

            //
            // Set defaults, then load the options
            m_ignoreFiles = false;
            m_ignoreFolders = false;
            m_prefixShortcutNames = false;
            m_createInSameLocation = true;
            m_shortcutLocation = "";

            // Options is optional, but once it exists every flag is taken from its attribute,
            // CreateInSameLocation included, so the true default survives only when the whole
            // element is absent.
            sourceNode = shortcuts.SelectSingleNode("Options");
            XmlElement options;
            if (sourceNode is XmlElement)
            {
                options = (XmlElement)sourceNode;
                m_ignoreFiles = Helper.StringToBool(options.GetAttribute("IgnoreFiles"));
                m_ignoreFolders = Helper.StringToBool(options.GetAttribute("IgnoreFolders"));
                m_prefixShortcutNames = Helper.StringToBool(options.GetAttribute("PrefixShortcutNames"));
                m_createInSameLocation = Helper.StringToBool(options.GetAttribute("CreateInSameLocation"));
                // XmlElement.GetAttribute returns "" for a missing attribute, so a missing
                // ShortcutLocation gives the empty setting that Execute maps to the work folder.
                m_shortcutLocation = options.GetAttribute("ShortcutLocation");
            }
        }

        //
        // Save
        //
        public override void Save(XmlDocument doc, XmlElement action)
        {
            // Create the required XmlElement as a child of action
            XmlElement shortcuts = doc.CreateElement("Shortcuts");
            // Writes the layout Load expects: a Shortcuts element holding Source, which carries
            // the FileSet, and Options.
            action.AppendChild(shortcuts);

            XmlElement sourceElement = doc.CreateElement("Source");
            shortcuts.AppendChild(sourceElement);

            XmlElement options = doc.CreateElement("Options");
            shortcuts.AppendChild(options);

            //
            // Add DataBatcherFileSet child to Source.
            sourceElement.InnerXml = m_sourceFileSet.SaveToXmlDoc().OuterXml;

            //
            // Add attributes to Source and Options.
            XmlAttribute attr_incomingFS = doc.CreateAttribute("IncomingFileSet");
            // bool.ToString gives "True" or "False", the text Load later passes to
            // Helper.StringToBool.
            attr_incomingFS.Value = m_sourceIncomingFileSet.ToString();
            sourceElement.Attributes.Append(attr_incomingFS);

            XmlAttribute attr_ignoreFiles = doc.CreateAttribute("IgnoreFiles");
            attr_ignoreFiles.Value = m_ignoreFiles.ToString();
            options.Attributes.Append(attr_ignoreFiles);

            XmlAttribute attr_ignoreFolders = doc.CreateAttribute("IgnoreFolders");
            attr_ignoreFolders.Value = m_ignoreFolders.ToString();
            options.Attributes.Append(attr_ignoreFolders);

            XmlAttribute attr_prefixShortcutNames = doc.CreateAttribute("PrefixShortcutNames");
            attr_prefixShortcutNames.Value = m_prefixShortcutNames.ToString();
            options.Attributes.Append(attr_prefixShortcutNames);

            XmlAttribute attr_createInSameLocation = doc.CreateAttribute("CreateInSameLocation");
            attr_createInSameLocation.Value = m_createInSameLocation.ToString();
            options.Attributes.Append(attr_createInSameLocation);

            XmlAttribute attr_shortcutLocation = doc.CreateAttribute("ShortcutLocation");
            // The raw field is written, not the ShortcutLocation property.
            attr_shortcutLocation.Value = m_shortcutLocation;
            options.Attributes.Append(attr_shortcutLocation);
        }
        //
        // Find
        //
        public override bool Find(string searchText)
        {
            // Check fixed strings first
            if (Name.IndexOf(searchText, StringComparison.InvariantCultureIgnoreCase) >= 0) return true;
            // Name and Data are compared under the invariant culture, ignoring case; because Data
            // holds the summary text, a search for "previous step" matches a step that uses the
            // incoming FileSet.
            if (Data.IndexOf(searchText, StringComparison.InvariantCultureIgnoreCase) >= 0) return true;

            // Walks the in-step FileSet even when the step is set to use the incoming one, so
            // stored pathnames stay searchable either way.
            foreach (FileSetItem item in m_sourceFileSet)
            {
                if (item.Pathname.IndexOf(searchText, StringComparison.OrdinalIgnoreCase) >= 0) return true;
            }
            if (ShortcutLocation.IndexOf(searchText, StringComparison.OrdinalIgnoreCase) >= 0) return true;

            return false;
        }
        //
        // Clone
        //
        public override Action Clone()
        {
            ShortcutsAction clone = new ShortcutsAction();

            clone.m_sourceIncomingFileSet = m_sourceIncomingFileSet;
            // The FileSet is cloned through FileSet.Clone instead of sharing the reference.
            clone.m_sourceFileSet = m_sourceFileSet.Clone();

            clone.m_ignoreFiles = m_ignoreFiles;
            clone.m_ignoreFolders = m_ignoreFolders;
            clone.m_prefixShortcutNames = m_prefixShortcutNames;
            clone.m_createInSameLocation = m_createInSameLocation;
            clone.m_shortcutLocation = m_shortcutLocation;

            return clone;
        }
        //
        // Execute
        //
        public override void Execute(IModuleRuntimeServices services, FileSet incomingFS, FileSet outgoingFS)
        {
            FileSet sourceFS;
            // The choice is made once, at run time; m_sourceFileSet is used only when the step is
            // not set to use the previous step's output.
            if (m_sourceIncomingFileSet == true) sourceFS = incomingFS;
            else sourceFS = m_sourceFileSet;

            services.Progress("Creating shortcuts to files");
            services.StartLogActivity("Creating shortcuts to files");
            if (m_sourceIncomingFileSet == true) services.LogMessage(String.Format(CultureInfo.InvariantCulture, "Source = incoming FileSet, containing {0} items.", sourceFS.Count));
            else services.LogMessage(String.Format(CultureInfo.InvariantCulture, "Source = in-step FileSet, containing {0} items.", sourceFS.Count));

            // terminate immediately, if the source FileSet is empty.
            if (sourceFS.Count == 0)
            {
                // The early return still calls EndLogActivity, keeping it paired with
                // StartLogActivity above.
                services.LogMessage("There are no items in source FileSet.");
                services.EndLogActivity();
                return;
            }

            // determine the shortcut location.
            string shortcutLocation = "";

            // With CreateInSameLocation true, shortcutLocation stays "" here, and
            // CreateShortcutToPath replaces it per item with that item's own folder.
            if (m_createInSameLocation == false)
            {
                shortcutLocation = ShortcutLocation;
                if (ShortcutLocation.Length == 0)
                {
                    // An empty setting means the job's work folder, which is logged because the
                    // user never typed it.
                    shortcutLocation = services.WorkFolderPathname;
                    services.LogMessage(String.Format(CultureInfo.InvariantCulture, "Resolved the shortcut location folder to '{0}'.", shortcutLocation));
                }
                else
                {
                    try
                    {
                        // Helper.ResolveSpecialOrRelativePathname turns the stored text into the
                        // folder to use; if it throws, the job is terminated and no item is
                        // processed.
                        shortcutLocation = Helper.ResolveSpecialOrRelativePathname(m_shortcutLocation, services);
                    }
                    catch (Exception ex)
                    {
                        services.LogFatalErrorMessage("The shortcut location folder is invalid.  " + ex.Message);
                        services.TerminateJob();
                        services.EndLogActivity();
                        return;
                    }
                    // The resolved folder is logged only when it differs from the stored text.
                    if (shortcutLocation != m_shortcutLocation) services.LogMessage(String.Format(CultureInfo.InvariantCulture, "Resolved the shortcut location folder to '{0}'.", shortcutLocation));
                }
            }

            // create shortcuts to items in the specified FileSet; add shortcuts onto outgoingFS.
            try
            {
                // The finally closes the step's log activity even if an exception leaves the item
                // loop.
                CreateShortcutsToItemsInFileSet(sourceFS, shortcutLocation, outgoingFS, services);
            }
            finally
            {
                services.EndLogActivity();
            }
        }

        //
        // CreateShortcutsToItemsInFileSet
        //
        private void CreateShortcutsToItemsInFileSet(FileSet sourceFS, string shortcutLocation, FileSet outgoingFS, IModuleRuntimeServices services)
        {
            // for each item in the source FileSet, create a shortcut.
            for (int i = 0; i < sourceFS.Count; i++)
            {
                // Cancellation is checked before each item, so items already processed keep their
                // shortcuts in outgoingFS.
                if (services.IsCancelledOrTerminated) return;
                FileSetItem fsItem = sourceFS[i];
                // Item numbers in the log are 1-based: the first item is "Item #1".
                services.StartLogActivity(String.Format(CultureInfo.InvariantCulture, "Item #{0}", i + 1));
                services.LogMessage(String.Format(CultureInfo.InvariantCulture, "Pathname = '{0}'", (fsItem.Pathname.Length == 0) ? "<empty>" : fsItem.Pathname));
                try
                {
                    // CheckStatus resolves the item's pathname against the work folder; the
                    // resolved form, not the stored one, is what the shortcut points to.
                    FileSetItemStatusInfo statusInfo = fsItem.CheckStatus(services.WorkFolderPathname);
                    string pathname = statusInfo.ResolvedPathname;
                    if (pathname != fsItem.Pathname)
                        services.LogMessage(String.Format(CultureInfo.InvariantCulture, "Resolved the item's pathname to '{0}'.", pathname));

                    services.LogMessage("Status = " + statusInfo.StatusText);
                    // Only File and Folder statuses lead to a shortcut; every other status is just
                    // logged.
                    switch (statusInfo.Status)
                    {
                        case FileSetItemStatus.File:
                            if (m_ignoreFiles == true) services.LogMessage("Ignored.");
                            else
                            {
                                // The folder check runs for each item but creates the folder at
                                // most once. If creation fails, the return stops all remaining
                                // items whether or not errors are fatal, and the finally still
                                // ends the item's log activity.
                                if ((m_createInSameLocation == false) && (!EnsureShortcutLocationFolderExists(shortcutLocation, services))) return;
                                // The bool result is not used here, so a failed shortcut doesn't
                                // stop the loop by itself.
                                CreateShortcutToPath(pathname, true, shortcutLocation, outgoingFS, services);
                            }
                            break;
                        case FileSetItemStatus.Folder:
                            if (m_ignoreFolders == true) services.LogMessage("Ignored.");
                            else
                            {
                                if ((m_createInSameLocation == false) && (!EnsureShortcutLocationFolderExists(shortcutLocation, services))) return;
                                CreateShortcutToPath(pathname, false, shortcutLocation, outgoingFS, services);
                            }
                            break;
                        default:
                            services.LogMessage("Can't create a shortcut to the item; its status indicates why not.");
                            break;
                    }
                }
                finally
                {
                    services.EndLogActivity();
                }
            }
        }

        //
        // CreateShortcutToPath
        // *** may throw ***
        //
        private bool CreateShortcutToPath(string pathname, bool isFile, string shortcutLocation, FileSet outgoingFS, IModuleRuntimeServices services)
        {
            // determine options to use
            bool prefixShortcutNames = m_prefixShortcutNames;
            bool createWebShortcut = false;
            bool fileExistsAlready = false;

            // determine location.
            if (m_createInSameLocation == true)
            {
                // For a folder item this is its parent: C:\Data\Reports gives C:\Data.
                shortcutLocation = System.IO.Path.GetDirectoryName(pathname);
            }

            // determine prefix and shortcut name
            string shortcutExt = ".lnk";
            string prefix = "";

            // GetFileName keeps the extension, so report.txt becomes "report.txt.lnk", or
            // "Shortcut to report.txt.lnk" with prefixing on.
            string shortcutName = System.IO.Path.GetFileName(pathname);
            if (shortcutName.EndsWith(".lnk", StringComparison.OrdinalIgnoreCase))
            {
                // An existing .lnk keeps its bare name and gets no prefix; for App.lnk in the same
                // location, App.lnk itself already exists, so the loop below settles on "App
                // (2).lnk".
                shortcutName = System.IO.Path.GetFileNameWithoutExtension(pathname);
                prefixShortcutNames = false;
                fileExistsAlready = true;
            }
            else if ((isFile == true) && (shortcutName.EndsWith(".url", StringComparison.OrdinalIgnoreCase)))
            {
                shortcutName = System.IO.Path.GetFileNameWithoutExtension(pathname);
                prefixShortcutNames = false;
                createWebShortcut = true;
                fileExistsAlready = true;
            }
            if (createWebShortcut == true) shortcutExt = ".url";
            // Prefixing was switched off above for .lnk and .url sources, so only other items get
            // "Shortcut to ".
            if (prefixShortcutNames == true) prefix = "Shortcut to ";

            // determine pathname of shortcut; create a title like
            // 'Shortcut to <name> (n).lnk' if we already have a shortcut
            // for something with that name
            string fileName = "";
            string shortcutPathname = "";
            int n = 1;
            // Counts up from 1 until a free name turns up: if "report.txt.lnk" exists, the next
            // try is "report.txt (2).lnk", then " (3)", with no upper bound.
            while (true)
            {
                if (n == 1) fileName = String.Format(CultureInfo.InvariantCulture, "{0}{1}{2}", prefix, shortcutName, shortcutExt);
                else fileName = String.Format(CultureInfo.InvariantCulture, "{0}{1} ({2}){3}", prefix, shortcutName, n, shortcutExt);
                shortcutPathname = System.IO.Path.Combine(shortcutLocation, fileName);

                // File.Exists is false for a directory, so only an existing file of that name
                // pushes n up.
                if (System.IO.File.Exists(shortcutPathname) == false) break;
                n++;
            }

            // create the shortcut
            try
            {
                if (createWebShortcut == true) CreateWebShortcut(shortcutPathname, pathname);
                else CreateShortcut(shortcutPathname, pathname);

                if (fileExistsAlready == true) services.LogMessage(String.Format(CultureInfo.InvariantCulture, "Created shortcut '{0}' as a copy of '{1}'.", shortcutPathname, pathname));
                else services.LogMessage(String.Format(CultureInfo.InvariantCulture, "Created shortcut '{0}' to '{1}'.", shortcutPathname, pathname));

                // The shortcut joins the outgoing FileSet only after creation and logging succeed.
                outgoingFS.Add(new FileSetItem(shortcutPathname));
                services.LogMessage("Shortcut pathname added to the step's outgoing FileSet.");
            }
            catch (Exception ex)
            {
                services.LogErrorMessage(String.Format(CultureInfo.InvariantCulture, "Failed to create shortcut '{0}'.  {1}", shortcutPathname, ex.Message));
                // The error is always logged; the job is also terminated only when errors are
                // treated as fatal, and false is returned either way.
                if (services.TreatErrorsAsFatal == true)
                {
                    services.TerminateJob();
                }
                return false;
            }

            return true;
        }

        //
        // EnsureShortcutLocationFolderExists
        //
        private bool EnsureShortcutLocationFolderExists(string folder, IModuleRuntimeServices services)
        {
            // An existing folder returns at once, which makes the repeated per-item calls cheap.
            if (System.IO.Directory.Exists(folder)) return true;

            services.LogMessage(String.Format(CultureInfo.InvariantCulture, "Creating shortcut location folder '{0}'", folder));
            try
            {
                // The file name is never created; it only gives Helper.CreateFolderForFile a file
                // pathname whose folder is the one wanted.
                Helper.CreateFolderForFile(System.IO.Path.Combine(folder, "dummy.txt"));
            }
            catch (Exception ex)
            {
                services.LogErrorMessage("Failed to create the shortcut location folder.  " + ex.Message);
                services.LogMessage("Can't continue creating shortcuts because the shortcut location folder couldn't be created.");
                if (services.TreatErrorsAsFatal == true)
                {
                    services.TerminateJob();
                }
                // False tells the caller to stop making shortcuts for the rest of the items.
                return false;
            }
            return true;
        }

        //
        // CreateWebShortcut
        //
        private void CreateWebShortcut(string targetPath, string sourcePath)
        {
            // A web shortcut is a byte copy of the source .url file; overwrite is allowed, though
            // the name loop has already picked a name no file holds.
            System.IO.File.Copy(sourcePath, targetPath, true);
        }
        //
        // CreateShortcut
        //
        private void CreateShortcut(string shortcutPath, string targetPath)
        {
            object shell = null;
            object link = null;

            try
            {
                // WScript.Shell is bound late through its ProgID; passing true makes a missing
                // registration throw, which CreateShortcutToPath catches and logs.
                Type shellType = Type.GetTypeFromProgID("WScript.Shell", true);
                shell = Activator.CreateInstance(shellType);
                link = shellType.InvokeMember("CreateShortcut", BindingFlags.Public | BindingFlags.InvokeMethod, null, shell, new object[] { shortcutPath });
                Type linkType = link.GetType();
                linkType.InvokeMember("TargetPath", BindingFlags.Public | BindingFlags.SetProperty, null, link, new object[] { targetPath });
                linkType.InvokeMember("WindowStyle", BindingFlags.Public | BindingFlags.SetProperty, null, link, new object[] { 1 });
                // The shortcut object only describes the link; Save is the call that writes the
                // .lnk file to shortcutPath.
                linkType.InvokeMember("Save", BindingFlags.Public | BindingFlags.InvokeMethod, null, link, new object[0] { });
            }
            finally
            {
                // Both COM objects are released in the finally even when a call above throws, the
                // link before the shell that created it.
                if (link != null) Marshal.ReleaseComObject(link);
                if (shell != null) Marshal.ReleaseComObject(shell);
            }
        }

        /// <summary>
        /// True means Execute takes its items from the incoming FileSet instead of m_sourceFileSet.
        /// </summary>
        private bool m_sourceIncomingFileSet;
        /// <summary>
        /// Kept non-null by the constructor and the SourceFileSet setter; Load refills this same
        /// object instead of replacing it.
        /// </summary>
        private FileSet m_sourceFileSet;

        private bool m_ignoreFiles;
        private bool m_ignoreFolders;
        private bool m_prefixShortcutNames;
        /// <summary>
        /// True puts each shortcut in its target's own folder; false uses the resolved shortcut
        /// location.
        /// </summary>
        private bool m_createInSameLocation;
        /// <summary>
        /// Raw stored text; it may be null through the setter, and empty means the work folder at
        /// run time.
        /// </summary>
        string m_shortcutLocation;
    }
}
