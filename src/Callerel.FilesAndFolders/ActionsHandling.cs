/*
 * Holds an ordered list of file operations ("actions") for a batch step, stored as XML, and one
 * concrete action that sets or clears file and folder attributes. Actions.Load parses an "Actions"
 * document and builds one action per "Action" element from the name of that element's first child,
 * counting any that fail instead of stopping. Save writes the list back, and each action adds its
 * own child element. At run time an action's Execute gets services for progress, logging and
 * cancellation, a FileSet from the previous step, and an outgoing FileSet to which it adds each
 * item it changed. AttributesAction walks its chosen source set, resolves each item's status, and
 * sends files, folders and wildcards to separate handlers that log errors and may end the job.
 */
namespace Callerel.FilesAndFolders
{
    using System;
    using System.IO;
    using System.Collections;
    using System.Globalization;
    using System.Xml;
    using System.Text;
    using Callerel.DataBatcherModuleItf;

    #region internal abstract class Action
    /// <summary>
    /// Base for every action kind: each one reads and writes its own XML element, describes itself
    /// through Name and Data, runs against file sets, answers text searches and copies itself.
    /// </summary>
    internal abstract class Action
    {
        public abstract string Name
        {
            get;
        }

        /// <summary>
        /// Readable summary of the action's settings; AttributesAction.Find searches this text as
        /// well as Name.
        /// </summary>
        public abstract string Data
        {
            get;
        }

        /// <summary>
        /// Receives the action-specific element, the first child of an "Action" element, as
        /// LoadNewAction passes it.
        /// </summary>
        public abstract void Load(XmlElement element);

        /// <summary>
        /// Receives the outer "Action" element already placed in the document, and must append its
        /// own child element beneath it so Load can read it back.
        /// </summary>
        public abstract void Save(XmlDocument doc, XmlElement action);

        /// <summary>
        /// incomingFS is the set handed on by the previous step; outgoingFS collects what this
        /// action produced or changed for later steps.
        /// </summary>
        public abstract void Execute(IModuleRuntimeServices services, FileSet incomingFS, FileSet outgoingFS);

        public abstract bool Find(string searchText);

        public abstract Action Clone();

    }
    #endregion

    #region internal class Actions
    /// <summary>
    /// Ordered list of actions kept in an untyped ArrayList; the order of entries is the order Save
    /// writes them.
    /// </summary>
    internal class Actions : IEnumerable
    {
        public Actions()
        {
            m_actions = new ArrayList();
        }

        public IEnumerator GetEnumerator()
        {
            return new ActionEnumerator(this);
        }

        public int Count
        {
            get
            {
                return m_actions.Count;
            }
        }

        /// <summary>
        /// Checks the bounds itself so that a bad index is reported under the parameter name
        /// "index".
        /// </summary>
        public Action this[int index]
        {
            get
            {
                if (index < 0 || index >= m_actions.Count)
                {
                    throw new ArgumentOutOfRangeException("index");
                }
                return((Action) m_actions[index]);
            }
        }

        public void Clear()
        {
            m_actions.Clear();
        }

        public void AddAction(Action action)
        {
            m_actions.Add(action);
        }

        public void RemoveAction(int index)
        {
            m_actions.RemoveAt(index);
        }

        /// <summary>
        /// Both arguments are checked before the list is touched, so a failed call leaves the list
        /// as it was.
        /// </summary>
        public void ReplaceAction(int index, Action newAction)
        {
            if (newAction == null)
            {
                throw new ArgumentNullException("newAction");
            }
            if (index < 0 || index >= m_actions.Count)
            {
                throw new ArgumentOutOfRangeException("index");
            }
            m_actions[index] = newAction;
        }

        /// <summary>
        /// Replaces the whole list and returns how many "Action" elements could not be loaded. A
        /// null argument, malformed XML or a wrong root name throws instead. An empty string gives
        /// an empty list and returns 0.
        /// </summary>
        public int Load(string xml)
        {
            if (xml == null)
            {
                throw new ArgumentNullException("xml");
            }

            // Cleared before any parsing, so when a later line throws, the previous contents are
            // already gone and the list stays empty.
            m_actions.Clear();
            if (xml.Length == 0)
            {
                return 0;
            }

            XmlDocument outerDoc = new XmlDocument();
            outerDoc.LoadXml(xml);
            // The root name is compared case-sensitively; "actions" is rejected.
            if ((outerDoc.DocumentElement.Name) != "Actions")
            {
                throw new FilesAndFoldersException("The name of the root element is invalid (should be \"Actions\").");
            }

            // Only direct children named "Action" are read; any other child elements of the root
            // are ignored.
            XmlNodeList actionList = outerDoc.DocumentElement.SelectNodes("Action");
            int countOfInvalidActions = 0;
            Action action;
            foreach(XmlNode actionNode in actionList)
            {
                if (actionNode is XmlElement)
                {
                    // Any failure in one action is swallowed and counted. For example, three
                    // "Action" elements where one has an unknown child name give a list of two and
                    // a return value of 1.
                    try
                    {
                        action = this.LoadNewAction((XmlElement) actionNode);
                    }
                    catch (Exception)
                    {
                        ++countOfInvalidActions;
                        continue;
                    }
                    m_actions.Add(action);
                }
            }

            return countOfInvalidActions;
        }

        /// <summary>
        /// Builds a new document each time: root "Actions" with Version "1.0", then one "Action"
        /// element per entry in list order. Load does not read the Version attribute, so the
        /// returned OuterXml round-trips through Load.
        /// </summary>
        public string Save()
        {
            XmlDocument doc = new XmlDocument();
            XmlElement actions = doc.CreateElement("Actions");
            doc.AppendChild(actions);
            XmlAttribute version = doc.CreateAttribute("Version");
            version.Value = "1.0";
            actions.Attributes.Append(version);

            XmlElement outerActionElement;
            for(int i=0; i < m_actions.Count; ++i)
            {
                outerActionElement = doc.CreateElement("Action");
                // The element is attached before the action's Save runs, so the action writes into
                // an element that is already part of the document.
                actions.AppendChild(outerActionElement);
                ((Action) m_actions[i]).Save(doc, outerActionElement);
            }

            return doc.OuterXml;
        }

        #region private class ActionEnumerator
        /// <summary>
        /// Reads the owning list directly on each call, with no snapshot or change check, so adding
        /// or removing actions during enumeration changes what is visited.
        /// </summary>
        private class ActionEnumerator : IEnumerator
        {
            public ActionEnumerator(Actions actions)
            {
                m_actions = actions;
            }

            public bool MoveNext()
            {
                // Position starts at -1. With Count 3 this yields positions 0, 1 and 2 and then
                // false; with Count 0 the test -1 < -1 fails at once.
                if (m_position < m_actions.Count - 1)
                {
                    ++m_position;
                    return true;
                }
                return false;
            }

            public void Reset()
            {
                m_position = -1;
            }

            /// <summary>
            /// Before the first MoveNext, or after Reset, the position is -1, and the ArrayList
            /// read throws.
            /// </summary>
            public object Current
            {
                get
                {
                    return m_actions.m_actions[m_position];
                }
            }

            private Actions m_actions;
            private int m_position = -1;
        }
        #endregion

        #region private methods
        /// <summary>
        /// Looks only at FirstChild, so an "Action" whose first child is a comment or text node is
        /// rejected even when an element follows it.
        /// </summary>
        private Action LoadNewAction(XmlElement actionElement)
        {
            // Should be just one child element.
            XmlElement childElement;
            if (!(actionElement.FirstChild is XmlElement))
            {
                throw new FilesAndFoldersException("The 'Action' element does not have a child element.");
            }
            childElement = (XmlElement) actionElement.FirstChild;

            // Names are matched case-sensitively. Each branch builds a fresh action and lets its
            // Load throw on bad content, which Actions.Load then counts as one invalid action.
            switch(childElement.Name)
            {
                case "Copy":
                    CopyAction copyAction = new CopyAction();
                    copyAction.Load(childElement);
                    return copyAction;
                case "Create":
                    CreateAction createAction = new CreateAction();
                    createAction.Load(childElement);
                    return createAction;
                case "Delete":
                    DeleteAction deleteAction = new DeleteAction();
                    deleteAction.Load(childElement);
                    return deleteAction;
                case "Shortcuts":
                    ShortcutsAction shortcutsAction = new ShortcutsAction();
                    shortcutsAction.Load(childElement);
                    return shortcutsAction;
                case "Attributes":
                    AttributesAction attributesAction = new AttributesAction();
                    attributesAction.Load(childElement);
                    return attributesAction;
                case "Touch":
                    TouchAction touchAction = new TouchAction();
                    touchAction.Load(childElement);
                    return touchAction;
                default:
                    throw new FilesAndFoldersException("'" + childElement.Name + "' is an unknown action.");
            }
        }
        #endregion

        private ArrayList m_actions;
    }
    #endregion

    #region internal class AttributesAction : Action
    /// <summary>
    /// Changes the ReadOnly, Archive, System and Hidden attributes. When ChangeFiles is true it
    /// acts on files, including files found in folders and wildcard matches; when false it acts on
    /// the folders themselves. Each attribute is an int: above zero sets it, below zero clears it,
    /// zero leaves it alone.
    /// </summary>
    internal class AttributesAction : Action
    {
        /// <summary>
        /// With every attribute at zero, a new action changes nothing at run time until at least
        /// one attribute setting is non-zero.
        /// </summary>
        public AttributesAction()
        {
            m_sourceIncomingFileSet = true;
            m_sourceFileSet = new FileSet();
            m_changeFiles = true;
            m_readOnly = 0;
            m_archive = 0;
            m_system = 0;
            m_hidden = 0;
        }

        public override string Name
        {
            get
            {
                return "Change Attributes of Files";
            }
        }

        /// <summary>
        /// Describes only where the files come from, not which attributes change, and uses the
        /// singular form for exactly one item.
        /// </summary>
        public override string Data
        {
            get
            {
                StringBuilder sb = new StringBuilder();
                if (m_sourceIncomingFileSet)
                {
                    sb.Append("Files to change the attributes of = files supplied by the previous step.");
                }
                else
                {
                    if (m_sourceFileSet.Count == 1)
                    {
                        sb.Append("Files to change the attributes of = 1 file item.");
                    }
                    else
                    {
                        sb.Append(string.Format(CultureInfo.CurrentCulture, "Files to change the attributes of = {0} file items.", m_sourceFileSet.Count));
                    }
                }

                return sb.ToString();
            }
        }

        public bool SourceIncomingFileSet
        {
            get
            {
                return m_sourceIncomingFileSet;
            }
            set
            {
                m_sourceIncomingFileSet = value;
            }
        }

        /// <summary>
        /// The setter refuses null, so the other members use m_sourceFileSet without checking it.
        /// The getter hands out the same object, so a caller's edits to it change this action.
        /// </summary>
        public FileSet SourceFileSet
        {
            get
            {
                return m_sourceFileSet;
            }
            set
            {
                if (value == null)
                {
                    throw new FilesAndFoldersException("Property 'SourceFileSet' must not be set to null.");
                }
                m_sourceFileSet = value;
            }
        }

        /// <summary>
        /// When false, only folders are targeted and the ReadOnly setting is not applied to them.
        /// </summary>
        public bool ChangeFiles
        {
            get
            {
                return m_changeFiles;
            }
            set
            {
                m_changeFiles = value;
            }
        }

        /// <summary>
        /// Any positive value sets the attribute and any negative value clears it; the size of the
        /// value does not matter.
        /// </summary>
        public int ReadOnlyAttrib
        {
            get
            {
                return m_readOnly;
            }
            set
            {
                m_readOnly = value;
            }
        }

        public int ArchiveAttrib
        {
            get
            {
                return m_archive;
            }
            set
            {
                m_archive = value;
            }
        }

        public int SystemAttrib
        {
            get
            {
                return m_system;
            }
            set
            {
                m_system = value;
            }
        }

        public int HiddenAttrib
        {
            get
            {
                return m_hidden;
            }
            set
            {
                m_hidden = value;
            }
        }

        /// <summary>
        /// The "Source" element is required. A missing "DataBatcherFileSet" resets the in-step set,
        /// and a set that fails to load is rethrown as FilesAndFoldersException with the inner
        /// message. "Options" is optional, and each option is parsed by Helper with the constructor
        /// default passed as the second argument.
        /// </summary>
        public override void Load(XmlElement attributes)
        {
            XmlNode node = attributes.SelectSingleNode("Source");
            XmlElement sourceElement;
            if (!(node is XmlElement))
            {
                throw new FilesAndFoldersException("The 'Source' XML element is missing.");
            }
            sourceElement = (XmlElement) node;

            m_sourceIncomingFileSet = Helper.StringToBool(sourceElement.GetAttribute("IncomingFileSet"));
            node = sourceElement.SelectSingleNode("DataBatcherFileSet");
            XmlElement fileSetElement;
            if (!(node is XmlElement))
            {
                m_sourceFileSet.Reset();
            }
            else
            {
                fileSetElement = (XmlElement) node;
                try
                {
                    // The FileSet is loaded from the element's OuterXml, so it receives markup
                    // that includes its own "DataBatcherFileSet" root.
                    m_sourceFileSet.Load(fileSetElement.OuterXml);
                }
                catch (Exception ex)
                {
                    throw new FilesAndFoldersException("Failed to load the source FileSet.  " + ex.Message);
                }
            }

            // The options are reset to the constructor defaults first, so a missing "Options"
            // element does not keep values from an earlier Load on the same instance.
            m_changeFiles = true;
            m_readOnly = 0;
            m_archive = 0;
            m_system = 0;
            m_hidden = 0;
            node = attributes.SelectSingleNode("Options");
            XmlElement optionsElement;
            if (node is XmlElement)
            {
                optionsElement = (XmlElement) node;
                m_changeFiles = Helper.StringToBool(optionsElement.GetAttribute("ChangeFiles"), true);
                m_readOnly = Helper.StringToInt32(optionsElement.GetAttribute("ReadOnlyAttrib"), 0);
                m_archive = Helper.StringToInt32(optionsElement.GetAttribute("ArchiveAttrib"), 0);
                m_system = Helper.StringToInt32(optionsElement.GetAttribute("SystemAttrib"), 0);
                m_hidden = Helper.StringToInt32(optionsElement.GetAttribute("HiddenAttrib"), 0);
            }
        }

        /// <summary>
        /// Mirrors Load: an "Attributes" element with "Source" and "Options" children. Booleans go
        /// out through bool.ToString, and integers use the invariant culture so that Load parses
        /// them the same under any culture.
        /// </summary>
        public override void Save(XmlDocument doc, XmlElement action)
        {
            XmlElement attributes = doc.CreateElement("Attributes");
            action.AppendChild(attributes);

            XmlElement source = doc.CreateElement("Source");
            attributes.AppendChild(source);

            XmlElement options = doc.CreateElement("Options");
            attributes.AppendChild(options);

            // The in-step FileSet is saved even when the incoming set is selected, so its items
            // survive if the source is switched back. Setting InnerXml parses that XML into this
            // document.
            source.InnerXml = m_sourceFileSet.SaveToXmlDoc().OuterXml;
            XmlAttribute attr = doc.CreateAttribute("IncomingFileSet");
            attr.Value = m_sourceIncomingFileSet.ToString();
            source.Attributes.Append(attr);

            attr = doc.CreateAttribute("ChangeFiles");
            attr.Value = m_changeFiles.ToString();
            options.Attributes.Append(attr);
            attr = doc.CreateAttribute("ReadOnlyAttrib");
            attr.Value = m_readOnly.ToString(CultureInfo.InvariantCulture);
            options.Attributes.Append(attr);
            attr = doc.CreateAttribute("ArchiveAttrib");
            attr.Value = m_archive.ToString(CultureInfo.InvariantCulture);
            options.Attributes.Append(attr);
            attr = doc.CreateAttribute("SystemAttrib");
            attr.Value = m_system.ToString(CultureInfo.InvariantCulture);
            options.Attributes.Append(attr);
            attr = doc.CreateAttribute("HiddenAttrib");
            attr.Value = m_hidden.ToString(CultureInfo.InvariantCulture);
            options.Attributes.Append(attr);
        }

        /// <summary>
        /// Name and Data are compared with invariant-culture ignore-case, and pathnames with
        /// ordinal ignore-case. The in-step items are searched even when the incoming set is
        /// selected; the attribute values are never searched.
        /// </summary>
        public override bool Find(string searchText)
        {
            if (this.Name.IndexOf(searchText, StringComparison.InvariantCultureIgnoreCase) >= 0)
            {
                return true;
            }
            if (this.Data.IndexOf(searchText, StringComparison.InvariantCultureIgnoreCase) >= 0)
            {
                return true;
            }

            foreach (FileSetItem item in m_sourceFileSet)
            {
                if (item.Pathname.IndexOf(searchText, StringComparison.OrdinalIgnoreCase) >= 0)
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// The copy gets its own FileSet from FileSet.Clone instead of sharing this instance's
        /// object, so editing one action's set does not touch the other.
        /// </summary>
        public override Action Clone()
        {
            AttributesAction newAction = new AttributesAction();
            newAction.m_sourceIncomingFileSet = this.m_sourceIncomingFileSet;
            newAction.m_sourceFileSet = this.m_sourceFileSet.Clone();

            newAction.m_changeFiles = this.m_changeFiles;
            newAction.m_readOnly = this.m_readOnly;
            newAction.m_archive = this.m_archive;
            newAction.m_system = this.m_system;
            newAction.m_hidden = this.m_hidden;

            return newAction;
        }

        /// <summary>
        /// Opens one log activity and closes it on every path: after the two early returns, or in
        /// the finally block once processing has run. Only items whose attributes actually changed
        /// reach outgoingFS.
        /// </summary>
        public override void Execute(IModuleRuntimeServices services, FileSet incomingFS, FileSet outgoingFS)
        {
            FileSet sourceFS;
            if (m_sourceIncomingFileSet)
            {
                sourceFS = incomingFS;
            }
            else
            {
                sourceFS = m_sourceFileSet;
            }

            services.Progress("Changing the attributes of files");

            // Read-only isn't changed on folders; the setting itself is kept.
            int readOnly = m_readOnly;
            // The local copy is used only for the nothing-to-do check below. For example, with
            // ChangeFiles false and only ReadOnly set to 1, readOnly becomes 0, all four values
            // are zero, and the step logs that nothing is to be changed and returns.
            if (!m_changeFiles)
            {
                readOnly = 0;
            }

            services.StartLogActivity("Changing the attributes of files");
            if (m_sourceIncomingFileSet)
            {
                services.LogMessage(string.Format(CultureInfo.InvariantCulture, "Source = incoming FileSet, containing {0} items.", sourceFS.Count));
            }
            else
            {
                services.LogMessage(string.Format(CultureInfo.InvariantCulture, "Source = in-step FileSet, containing {0} items.", sourceFS.Count));
            }

            // The empty-source case is checked and logged before the no-attribute case.
            if (sourceFS.Count == 0)
            {
                services.LogMessage("There are no items in source FileSet.");
                services.EndLogActivity();
                return;
            }
            if (readOnly == 0 && m_archive == 0 && m_system == 0 && m_hidden == 0)
            {
                services.LogMessage("None of the 4 attributes are set to be changed.");
                services.EndLogActivity();
                return;
            }

            try
            {
                this.ChangeAttributesOfItemsInFileSet(sourceFS, outgoingFS, services);
            }
            finally
            {
                services.EndLogActivity();
            }
        }

        #region private methods
        /// <summary>
        /// Checks for cancellation before each item and gives each item its own nested log
        /// activity, numbered from 1, which the finally block closes even if CheckStatus throws.
        /// Exceptions from CheckStatus are not caught here and leave Execute. The item's pathname
        /// is resolved against the work folder.
        /// </summary>
        private void ChangeAttributesOfItemsInFileSet(FileSet sourceFS, FileSet outgoingFS, IModuleRuntimeServices services)
        {
            FileSetItem item;
            string resolvedPathname;
            for (int i = 0; i < sourceFS.Count; ++i)
            {
                if (services.IsCancelledOrTerminated)
                {
                    return;
                }

                item = sourceFS[i];
                services.StartLogActivity(string.Format(CultureInfo.InvariantCulture, "Item #{0}", i+1));
                services.LogMessage(string.Format(CultureInfo.InvariantCulture, "Pathname = '{0}'", (item.Pathname.Length == 0 ? "<empty>" : item.Pathname)));
                try
                {
                    FileSetItemStatusInfo statusInfo = item.CheckStatus(services.WorkFolderPathname);
                    resolvedPathname = statusInfo.ResolvedPathname;
                        if (resolvedPathname != item.Pathname)
                    {
                        services.LogMessage(string.Format(CultureInfo.InvariantCulture, "Resolved the item's pathname to '{0}'.", resolvedPathname));
                    }
                    services.LogMessage("Status = " + statusInfo.StatusText);
                    switch(statusInfo.Status)
                    {
                        // A plain file pathname is skipped when folders are the target, because a
                        // file cannot be handled as a folder.
                        case FileSetItemStatus.File:
                            if (m_changeFiles)
                            {
                                this.ProcessFile(resolvedPathname, outgoingFS, services);
                            }
                            else
                            {
                                services.LogMessage("Ignored.");
                            }
                            break;
                        case FileSetItemStatus.Folder:
                            // Folders are handled whatever ChangeFiles is; ProcessFolder decides
                            // whether to change the files inside or the folder itself.
                            this.ProcessFolder(resolvedPathname, item.IncludeSubfolders, outgoingFS, services);
                            break;
                        case FileSetItemStatus.WildcardSpec:
                            this.ProcessWildcard(resolvedPathname, item.IncludeSubfolders, outgoingFS, services);
                            break;
                        default:
                            services.LogMessage("Can't change the attributes of the item; its status indicates why not.");
                            break;
                    }
                }
                finally
                {
                    services.EndLogActivity();
                }
            }

        }

        /// <summary>
        /// Applies the four settings one at a time, each through the Attributes property, and
        /// compares the starting value with the final one to decide whether the file counts as
        /// changed. For example, a file with ReadOnly and Archive, ReadOnly set to -1 and Hidden
        /// set to 1 ends with Archive and Hidden, so it is logged and added to outgoingFS. Errors
        /// are logged and end the job only when TreatErrorsAsFatal is set.
        /// </summary>
        private void ProcessFile(string pathname, FileSet outgoingFS, IModuleRuntimeServices services)
        {
            try
            {
                FileInfo fileInfo = new FileInfo(pathname);
                FileAttributes origAttrib = fileInfo.Attributes;
                if (m_readOnly > 0)
                {
                    fileInfo.Attributes |= FileAttributes.ReadOnly;
                }
                else if (m_readOnly < 0)
                {
                    fileInfo.Attributes &= ~(FileAttributes.ReadOnly);
                }
                if (m_archive > 0)
                {
                    fileInfo.Attributes |= FileAttributes.Archive;
                }
                else if (m_archive < 0)
                {
                    fileInfo.Attributes &= ~(FileAttributes.Archive);
                }
                if (m_system > 0)
                {
                    fileInfo.Attributes |= FileAttributes.System;
                }
                else if (m_system < 0)
                {
                    fileInfo.Attributes &= ~(FileAttributes.System);
                }
                if (m_hidden > 0)
                {
                    fileInfo.Attributes |= FileAttributes.Hidden;
                }
                else if (m_hidden < 0)
                {
                    fileInfo.Attributes &= ~(FileAttributes.Hidden);
                }
                if (origAttrib != fileInfo.Attributes)
                {
                    services.LogMessage(string.Format(CultureInfo.InvariantCulture, "Changed the attributes of '{0}'.", pathname));
                    outgoingFS.Add(new FileSetItem(pathname));
                    services.LogMessage("File pathname added to the step's outgoing FileSet.");
                }
                else
                {
                    services.LogMessage(string.Format(CultureInfo.InvariantCulture, "The attributes of '{0}' do not need to be changed.", pathname));
                }
            }
            catch (Exception ex)
            {
                services.LogErrorMessage("Failed to process the file.  " + ex.Message);
                if (services.TreatErrorsAsFatal)
                {
                    services.TerminateJob();
                }
            }
        }

        /// <summary>
        /// When ChangeFiles is true, processes the files directly in this folder; otherwise changes
        /// this folder's own Archive, System and Hidden attributes and never ReadOnly. It then
        /// recurses into subfolders if requested. An exception stops the rest of this folder, but a
        /// subfolder's failure is caught in its own call, so its sibling folders still run.
        /// </summary>
        private void ProcessFolder(string pathname, bool includeSubfolders, FileSet outgoingFS, IModuleRuntimeServices services)
        {
            try
            {
                DirectoryInfo folderInfo = new DirectoryInfo(pathname);
                if (m_changeFiles)
                {
                    // Change the attributes of the files located in this folder.
                    FileInfo[] files = folderInfo.GetFiles();
                    foreach (FileInfo fileInfo in files)
                    {
                        if (services.IsCancelledOrTerminated)
                        {
                            return;
                        }
                        this.ProcessFile(fileInfo.FullName, outgoingFS, services);
                    }
                }
                else
                {
                    // Change the attributes of this folder.
                    FileAttributes origAttrib = folderInfo.Attributes;
                    if (m_archive > 0)
                    {
                        folderInfo.Attributes |= FileAttributes.Archive;
                    }
                    else if (m_archive < 0)
                    {
                        folderInfo.Attributes &= ~(FileAttributes.Archive);
                    }
                    if (m_system > 0)
                    {
                        folderInfo.Attributes |= FileAttributes.System;
                    }
                    else if (m_system < 0)
                    {
                        folderInfo.Attributes &= ~(FileAttributes.System);
                    }
                    if (m_hidden > 0)
                    {
                        folderInfo.Attributes |= FileAttributes.Hidden;
                    }
                    else if (m_hidden < 0)
                    {
                        folderInfo.Attributes &= ~(FileAttributes.Hidden);
                    }
                    // The folder is reported and passed on only if an attribute actually differs
                    // after the updates.
                    if (origAttrib != folderInfo.Attributes)
                    {
                        services.LogMessage(string.Format(CultureInfo.InvariantCulture, "Changed the attributes of '{0}'.", pathname));
                        // The folder is passed on as a folder without its subfolders, so later
                        // steps get just this folder.
                        outgoingFS.Add(new FileSetItem(pathname, false, false));
                        services.LogMessage("Folder pathname added to the step's outgoing FileSet.");
                    }
                    else
                    {
                        services.LogMessage(string.Format(CultureInfo.InvariantCulture, "The attributes of '{0}' do not need to be changed.", pathname));
                    }
                }

                // Process each subfolder.
                if (!includeSubfolders)
                {
                    return;
                }
                // Every subfolder is visited, one recursive call per level of nesting.
                DirectoryInfo[] folders = folderInfo.GetDirectories();
                foreach(DirectoryInfo folder in folders)
                {
                    if (services.IsCancelledOrTerminated)
                    {
                        return;
                    }
                    this.ProcessFolder(folder.FullName, includeSubfolders, outgoingFS, services);
                }


            }
            catch (Exception ex)
            {
                services.LogErrorMessage("Failed to process the folder.  " + ex.Message);
                if (services.TreatErrorsAsFatal)
                {
                    services.TerminateJob();
                }
            }
        }

        /// <summary>
        /// Applies the pattern to files in the parent folder when ChangeFiles is true, or to
        /// folders in it otherwise. With subfolders included, the same pattern is then applied
        /// inside every subfolder at every depth. For example, "C:\Data\*.txt" also covers
        /// "C:\Data\A\*.txt" and "C:\Data\A\B\*.txt".
        /// </summary>
        private void ProcessWildcard(string wildcard, bool includeSubfolders, FileSet outgoingFS, IModuleRuntimeServices services)
        {
            try
            {
                // The wildcard is split into its folder part and its pattern part. For example,
                // "C:\Data\*.txt" gives "C:\Data" and "*.txt".
                string parentFolder = Path.GetDirectoryName(wildcard);
                string filename = Path.GetFileName(wildcard);

                DirectoryInfo parentFolderInfo = new DirectoryInfo(parentFolder);
                if (m_changeFiles)
                {
                    // Change the attributes of all the files in the folder that match the wildcard specification.
                    FileInfo[] files = parentFolderInfo.GetFiles(filename);
                    foreach(FileInfo fileInfo in files)
                    {
                        if (services.IsCancelledOrTerminated)
                        {
                            return;
                        }
                        this.ProcessFile(fileInfo.FullName, outgoingFS, services);
                    }
                }
                else
                {
                    // Change the attributes of all the folders in the folder that match the wildcard specification.
                    DirectoryInfo[] folders = parentFolderInfo.GetDirectories(filename);
                    foreach(DirectoryInfo folder in folders)
                    {
                        if (services.IsCancelledOrTerminated)
                        {
                            return;
                        }
                        // Passing false limits each matched folder to itself; deeper matches are
                        // found by the subfolder loop below, not by this call.
                        this.ProcessFolder(folder.FullName, false, outgoingFS, services);
                    }
                }

                // Process the folder's subfolders and files?
                if (!includeSubfolders)
                {
                    return;
                }
                // The subfolder list is unfiltered, so the walk descends into every subfolder,
                // including those that do not match the pattern.
                DirectoryInfo[] subfolders = parentFolderInfo.GetDirectories();
                foreach(DirectoryInfo subfolder in subfolders)
                {
                    if (services.IsCancelledOrTerminated)
                    {
                        return;
                    }
                    // Passes true so each subfolder repeats both the matching and the descent.
                    this.ProcessWildcard(Path.Combine(subfolder.FullName, filename), true, outgoingFS, services);
                }
            }
            catch (Exception ex)
            {
                services.LogErrorMessage("Failed to process all the files/folders indicated by the wildcard specification.  " + ex.Message);
                if (services.TreatErrorsAsFatal)
                {
                    services.TerminateJob();
                }
            }
        }
        #endregion

        /// <summary>
        /// When true, Execute works on the incoming set; the in-step set is still kept, saved and
        /// searched.
        /// </summary>
        private bool m_sourceIncomingFileSet;
        private FileSet m_sourceFileSet;
        private bool m_changeFiles;
        /// <summary>
        /// These four ints are read as set when above zero, clear when below zero, and leave alone
        /// at zero.
        /// </summary>
        private int m_readOnly;
        private int m_archive;
        private int m_system;
        private int m_hidden;
    }
    #endregion
}
