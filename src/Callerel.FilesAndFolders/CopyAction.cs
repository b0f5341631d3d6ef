using System;
using System.IO;
using System.Windows.Forms;
using System.Xml;
using System.Text;
using System.Globalization;
using System.Collections.Generic;
using Callerel.DataBatcherModuleItf;

namespace Callerel.FilesAndFolders
	{

	//*************************************************************************
	//  Class: CopyAction
	//
	/// <summary>
    /// An action that copies one or more files to a destination folder.
	/// </summary>
	//*************************************************************************
	internal class CopyAction : Action
		{
		//*********************************************************************
		//  Constructor: CopyAction()
		//
		/// <summary>
        /// Creates a new CopyAction object.
		/// </summary>
		//*********************************************************************

		public CopyAction()
			:
			base()
			{
            m_sourceIncomingFileSet = true;
            m_sourceFileSet = new FileSet();
			m_destinationFolderPath = "";
			m_destinationFolderExists = false;
			m_overwriteMode = OverwriteMode.Always;

			}


		//*********************************************************************
		//  Property: Name
		//
		/// <summary>
		/// Gets the name of the action.
		/// </summary>
		/// 
		/// <value>
		/// The name of the action as a string.
		/// </value>
        /// 
        /// <remarks>
        /// This property must be overridden by derived classes of Action.
        /// </remarks>
		//*********************************************************************

		public override string
		Name
			{
			get
				{
				return ("Copy Files");
				}
			}


        //*********************************************************************
        //  Property: Data
        //
        /// <summary>
        /// Gets the data associated with the action.
        /// </summary>
        /// 
        /// <value>
        /// The data associated with the action.
        /// </value>
        /// 
        /// <remarks>
        /// This property must be overridden by derived classes of Action.  If
        /// an action doesn't have any data to display, the derived class
        /// should return an empty string.
        /// </remarks>
        //*********************************************************************

        public override string
        Data
            {
            get
                {
                StringBuilder sb = new StringBuilder();

                if (this.SourceIncomingFileSet)
                    {
                    sb.Append("Source = files supplied by the previous step.  ");
                    }
                else if (this.SourceFileSet.Count == 1)
                    {
                    sb.Append("Source = 1 file item.  ");
                    }
                else
                    {
                    // Uses the current culture because this text is for display, while the log
                    // messages use the invariant culture.
                    sb.Append(String.Format(
                        CultureInfo.CurrentCulture,
                        "Source = {0} file items.  ",
                        this.SourceFileSet.Count
                        ));
                    }

                sb.Append(String.Format(
                    CultureInfo.InvariantCulture,
                    "Destination = '{0}'",
                    this.DestinationFolderPath
                    ));

                return ( sb.ToString() );
                }
            }


		//*********************************************************************
		//  Property: SourceIncomingFileSet
		//
		/// <summary>
		/// Gets or sets a flag indicating whether the incoming FileSet should
		/// be used as the source of data to be copied.
		/// </summary>
		/// 
		/// <value>
		/// true to use the incoming FileSet.  false to use the SourceFileSet
		/// property value.
		/// </value>
		//*********************************************************************

		public bool
		SourceIncomingFileSet
			{
			get
				{
				return (m_sourceIncomingFileSet);
				}

			set
				{
				m_sourceIncomingFileSet = value;
				}
			}


		//*********************************************************************
		//  Property: SourceFileSet
		//
		/// <summary>
		/// Gets or sets a file set that indicates the data to be copied.
		/// </summary>
		/// 
		/// <value>
		/// The file set that indicates the data to be copied.
		/// </value>
		///
		/// <remarks>
		/// This property is used only when the SourceIncomingFileSet property
		/// is set to false.
		/// </remarks>
		//*********************************************************************

		public FileSet
		SourceFileSet
			{
			get
				{
				return (m_sourceFileSet);
				}

			set
				{
                // Refused because Execute, Find and Save dereference this set without checking for
                // null.
                if (value == null)
					{
					throw new FilesAndFoldersException(
						"Property 'SourceFileSet' must not be set to null."
						);
					}

				m_sourceFileSet = value;
				}
			}


		//*********************************************************************
		//  Property: DestinationFolderPath
		//
		/// <summary>
		/// Gets or sets the pathname of the destination folder.
		/// </summary>
		/// 
		/// <value>
		/// The pathname of the destination folder.
		/// </value>
		///
		/// <remarks>
		/// An empty string specifies the work folder.
		/// </remarks>
		//*********************************************************************

		public string
		DestinationFolderPath
			{
			get
				{
				return (m_destinationFolderPath);
				}

			set
				{
                // Null is stored as empty so Execute and Save can use Length and the value without
                // null checks.
                if (value == null)
                    {
					value = "";
					}

				m_destinationFolderPath = value;
				}
			}


		//*********************************************************************
		//  Property: OverwriteMode
		//
		/// <summary>
		/// Gets or sets the overwrite mode
		/// </summary>
		/// 
		/// <value>
		/// An OverwriteMode value.
		/// </value>
		//*********************************************************************

		public OverwriteMode
		OverwriteMode
			{
			get
				{
				return (m_overwriteMode);
				}

			set
				{
				m_overwriteMode = value;
				}
			}


		//*********************************************************************
		//  Method: Load()
		//
		/// <summary>
        /// Loads the action from an XML element.
		/// </summary>
		///
		/// <param name="copy">
        /// XmlElement to load the action from.
		/// </param>
        /// 
        /// <remarks>
        /// This method must be overridden by derived classes of Action,
        /// because it knows how to load the XML representation of the
        /// derived class.
        /// </remarks>
		//*********************************************************************

		public override void
		Load
        (
        XmlElement copy
		)
			{
            // A missing or unknown attribute makes Enum.Parse throw, so older or hand-edited XML
            // loads as Always; matching ignores case.
            string strOverwriteMode = copy.GetAttribute("OverwriteMode");

            try
            {
                m_overwriteMode = (OverwriteMode)
                    Enum.Parse(
                        typeof(OverwriteMode), strOverwriteMode, true);
            }
            catch
            {
                m_overwriteMode = OverwriteMode.Always;
            }

            XmlNode nodeSource = copy.SelectSingleNode("Source");
            XmlElement eltSource;

            if ( (eltSource = nodeSource as XmlElement) == null )
                throw new FilesAndFoldersException(
                    "The 'Source' XML element is missing.");

            // Save writes this as bool.ToString(), that is "True" or "False".
            m_sourceIncomingFileSet = Helper.StringToBool(
                eltSource.GetAttribute("IncomingFileSet") );

            nodeSource = eltSource.SelectSingleNode("DataBatcherFileSet");

            XmlElement eltSourceFileSet;

            // Without a saved FileSet element, the in-step set is emptied so no items from a
            // previous load stay behind.
            if ( (eltSourceFileSet = nodeSource as XmlElement) == null)
                {
                // Not really required, but it doesn't hurt to be safe.

                m_sourceFileSet.Reset();
                }
            else
                {
                try
                    {
                    // Parsing is left to FileSet through its outer XML, and any failure is
                    // rewrapped so the caller gets a FilesAndFoldersException.
                    m_sourceFileSet.Load(eltSourceFileSet.OuterXml);
                    }
                catch (Exception e)
                    {
					throw new FilesAndFoldersException(
						"Failed to load the source FileSet.  " + e.Message
                        );
                    }
                }

            XmlNode nodeDest = copy.SelectSingleNode("Destination");
            XmlElement eltDest;

            if ( (eltDest = nodeDest as XmlElement) == null )
                throw new FilesAndFoldersException(
                    "The 'Destination' XML element is missing.");

            // A missing attribute gives an empty string, which Execute treats as the work folder.
            m_destinationFolderPath = eltDest.GetAttribute("FolderPathname");
			}


        //*********************************************************************
        //  Method: Save()
        //
        /// <summary>
        /// Saves the action to an XmlDocument.
        /// </summary>
        ///
        /// <param name="doc">
        /// XmlDocument to save to.
        /// </param>
        ///
        /// <param name="action">
        /// XmlElement that has already been added to doc, where action-specific
        /// data should be added.
        /// </param>
        /// 
        /// <remarks>
        /// This method must be overridden by derived classes of Action, because
        /// it knows how to save the derived class.
        /// </remarks>
        //*********************************************************************

        public override void
        Save
            (
            XmlDocument doc,
            XmlElement action
            )
            {
            XmlElement eltCopy = doc.CreateElement("Copy");
            action.AppendChild(eltCopy);

            XmlAttribute attrOverwriteMode = doc.CreateAttribute("OverwriteMode");
            attrOverwriteMode.Value = m_overwriteMode.ToString();
            eltCopy.Attributes.Append(attrOverwriteMode);

            XmlElement eltSource = doc.CreateElement("Source");
            XmlElement eltDest = doc.CreateElement("Destination");

            eltCopy.AppendChild(eltSource);
            eltCopy.AppendChild(eltDest);

            // Assigning InnerXml replaces the children of Source, so the FileSet is written before
            // the attribute is added; Load reads it back as the DataBatcherFileSet child.
            eltSource.InnerXml = m_sourceFileSet.SaveToXmlDoc().OuterXml;

            XmlAttribute attrSource = doc.CreateAttribute("IncomingFileSet");
            attrSource.Value = m_sourceIncomingFileSet.ToString();
            eltSource.Attributes.Append(attrSource);

            XmlAttribute attrFolderPath = doc.CreateAttribute("FolderPathname");
            attrFolderPath.Value = m_destinationFolderPath;
            eltDest.Attributes.Append(attrFolderPath);
            }


        //*********************************************************************
        //  Method: Find()
        //
        /// <summary>
        /// Gets a flag indicating whether the action contains the specified text.
        /// </summary>
        /// 
        /// <param name="searchText">
        /// The text to search for.
        /// </param>
        /// 
        /// <returns>
        /// true if the action contains searchText.
        /// </returns>
        //*********************************************************************

        public override bool
        Find
            (
            string searchText
            )
            {
            if (this.Name.IndexOf(searchText, StringComparison.InvariantCultureIgnoreCase) >= 0)
                return (true);

            if (this.Data.IndexOf(searchText, StringComparison.InvariantCultureIgnoreCase) >= 0)
                return (true);

            // Item paths are searched even when the incoming FileSet is used, since the in-step
            // items remain part of the saved action.
            foreach (FileSetItem item in m_sourceFileSet)
                {
                if (item.Pathname.IndexOf(searchText, StringComparison.OrdinalIgnoreCase) >= 0)
                    return (true);
                }

            return (false);
            }


		//*********************************************************************
		//  Method: Clone()
		//
		/// <summary>
        /// Creates a copy of the action.
		/// </summary>
		/// 
		/// <returns>
		/// A copy of the action as an Action object.
		/// </returns>
        /// 
        /// <remarks>
        /// Each derived class of Action must override this method because it
        /// knows how to make a copy of the derived class.
        /// </remarks>
		//*********************************************************************

		public override Action
		Clone()
			{
			CopyAction action = new CopyAction();
			action.m_sourceIncomingFileSet = m_sourceIncomingFileSet;
            // The FileSet is cloned so that editing the copy's items does not change this action.
            action.m_sourceFileSet = m_sourceFileSet.Clone();
			action.m_destinationFolderPath = m_destinationFolderPath;
			action.m_destinationFolderExists = m_destinationFolderExists;
			action.m_overwriteMode = m_overwriteMode;
			return (action);
			}


        //*********************************************************************
        //  Method: Execute()
        //
        /// <summary>
        /// Executes the action.
        /// </summary>
        /// 
        /// <param name="services">
        /// Provides services the module can use during execution.
        /// </param>
        /// 
        /// <param name="incomingFS">
        /// The incoming FileSet object.
        /// </param>
        /// 
        /// <param name="outgoingFS">
        /// The outgoing FileSet object.
        /// </param>
        //*********************************************************************

		public override void
        Execute
            (
            IModuleRuntimeServices services,
            FileSet incomingFS,
			FileSet outgoingFS
			)
			{
            FileSet fsSource;

            // With the incoming source, the saved in-step FileSet is ignored even if it has items.
            if (m_sourceIncomingFileSet)
                fsSource = incomingFS;
            else
                fsSource = m_sourceFileSet;

            services.Progress("Copying files to destination folder");

            services.StartLogActivity("Copying files to destination folder");

            if (m_sourceIncomingFileSet)
                {
                services.LogMessage(String.Format(
                    CultureInfo.InvariantCulture,
                    "Source = incoming FileSet, containing {0} items.",
                    fsSource.Count
                    ));
                }
            else
                {
                services.LogMessage(String.Format(
                    CultureInfo.InvariantCulture,
                    "Source = in-step FileSet, containing {0} items.",
                    fsSource.Count
                    ));
                }
    
            services.LogMessage("Overwrite mode = " + m_overwriteMode);

            services.LogMessage(String.Format(
                CultureInfo.InvariantCulture,
                "Destination folder = '{0}'.",
                (m_destinationFolderPath.Length == 0) ? "<empty>" :
                    m_destinationFolderPath
                ));

            // An empty source ends the step before the destination is resolved, so no folder is
            // created and nothing is added to outgoingFS.
            if (fsSource.Count == 0)
                {
                services.LogMessage("There are no items in source FileSet to be copied.");
                services.EndLogActivity();
                return;
                }

            // Resolve the destination folder.

            string DestinationFolder = m_destinationFolderPath;

			// An empty path means the work folder, which needs no further resolving.
			if (m_destinationFolderPath.Length == 0)
				{
                DestinationFolder = services.WorkFolderPathname;

                services.LogMessage(String.Format(
                    CultureInfo.InvariantCulture,
                    "Resolved the destination folder to '{0}'.",
                    DestinationFolder
                    ));
                }
            else
                {
				try
					{
                    DestinationFolder = Helper.ResolveSpecialOrRelativePathname(
                        m_destinationFolderPath, services);
					}
				catch (Exception e)
					{
                    services.LogFatalErrorMessage(
                        "The destination folder's pathname is invalid.  " + e.Message
                        );

                    // The log activity opened above is closed here by hand because this return
                    // comes before the try/finally below.
                    services.TerminateJob();
                    services.EndLogActivity();
                    return;
					}

                // The resolved path is logged only when resolving changed it, to keep the log
                // short.
                if ( DestinationFolder != m_destinationFolderPath )
                    {
                    services.LogMessage(String.Format(
                        CultureInfo.InvariantCulture,
                        "Resolved the destination folder to '{0}'.",
                        DestinationFolder
                        ));
                    }
                }

            // Do the copy.

            try
                {
                this.CopyFileSetToFolder(
                    fsSource, DestinationFolder, outgoingFS, services);
                }
            finally
                {
                // The finally closes the activity even if the copy throws; the exception itself
                // still goes on to the caller.
                services.EndLogActivity();
                }
			}


		//*********************************************************************
		//  Method: CopyFileSetToFolder()
		//
		/// <summary>
		/// Copies a file set to a destination folder.
		/// </summary>
		///
		/// <param name="sourceFS">
		/// The FileSet to copy.
		/// </param>
		///
		/// <param name="destFolder">
		/// The path to the destination folder.  This will only be created (if it
		/// doesn't already exist) if items need to be copied to it.
        /// </param>
        /// 
        /// <param name="outgoingFS">
        /// The step's outgoing FileSet object.  Pathnames of copied files
        /// are added to this FileSet.
		/// </param>
		///
		/// <param name="services">
        /// Provides services the module can use during execution.
        /// </param>
        //*********************************************************************

        private void
		CopyFileSetToFolder
			(
            FileSet sourceFS,
			string destFolder,
			FileSet outgoingFS,
			IModuleRuntimeServices services
            )
			{
			// Reset on each run so that a folder deleted since the last run is created again.
			m_destinationFolderExists = false;

			for (int i = 0; i < sourceFS.Count; i++)
				{
				// Checked once per item; a cancel during an item is also seen inside
				// CopyFileSystemInfos.
				if (services.IsCancelledOrTerminated)
					return;

                FileSetItem item = sourceFS[i];

                services.StartLogActivity(String.Format(
                    CultureInfo.InvariantCulture,
                    "Item #{0}",
                    i + 1
                    ));

                services.LogMessage(String.Format(
                    CultureInfo.InvariantCulture,
                    "Pathname = '{0}'",
                    (item.Pathname.Length == 0) ? "<empty>" : item.Pathname
                    ));

                try
                    {
                    // Relative item paths are resolved against the work folder, not the current
                    // directory.
                    FileSetItemStatusInfo status = item.CheckStatus(
                        services.WorkFolderPathname);

                    string strNewPathname = status.ResolvedPathname;

                    if (strNewPathname != item.Pathname)
                        {
                        services.LogMessage(String.Format(
                            CultureInfo.InvariantCulture,
                            "Resolved the item's pathname to '{0}'.",
                            strNewPathname
                            ));
                        }

                    services.LogMessage("Status = " + status.StatusText);

                    switch (status.Status)
                        {
                        case FileSetItemStatus.File:

                            try
                                {
                                FileInfo infoFile = new FileInfo(strNewPathname);

                                // The destination is created only when there is something to copy,
                                // so a FileSet with nothing copyable leaves no empty folder
                                // behind.
                                if (!this.EnsureDestinationFolderExists(
                                    destFolder, services) )
                                    {
                                    // We've already written an error message to
                                    // the log file.

                                    return;
                                    }

                                // A single file is wrapped in an array so that files, folders and
                                // wildcard results all go through one copy routine.
                                FileSystemInfo[] infos =
                                    new FileSystemInfo[] {infoFile};

								this.CopyFileSystemInfos(
									infos,
									destFolder,
									false,
									outgoingFS,
									services
									);
								}

                            catch (Exception e)
                            {
                            services.LogErrorMessage(
                                "Failed to copy the file.  " + e.Message);

                            // A non-fatal failure is logged and the loop moves on to the next
                            // item.
                            if (services.TreatErrorsAsFatal)
                                {
                                services.TerminateJob();
                                return;
                                }
                            }

                            break;

                        case FileSetItemStatus.Folder:

                            try
                                {
                                DirectoryInfo infoFolder = new DirectoryInfo(
                                    strNewPathname);

                                if (!this.EnsureDestinationFolderExists(
                                    destFolder, services) )
                                    {
                                    // We've already written an error message to
                                    // the log file.

                                    return;
                                    }

                                FileSystemInfo[] infos =
                                    new FileSystemInfo[] {infoFolder};

								// The folder itself is not recreated under destFolder; its
								// contents are copied directly into destFolder.
								this.CopyFileSystemInfos(
									infos,
									destFolder,
                                    item.IncludeSubfolders,
									outgoingFS,
									services
									);
                                }

                            catch (Exception e)
								{
                                services.LogErrorMessage(
                                    "Failed to copy the folder.  " + e.Message);

								if (services.TreatErrorsAsFatal)
									{
									services.TerminateJob();
									return;
									}
								}

							break;

						case FileSetItemStatus.WildcardSpec:

							try
								{
								// For a path such as 'C:\in\*.txt' this gives 'C:\in', and the
								// Substring below skips the separator to give '*.txt'.
								string DirPath = Path.GetDirectoryName(
									strNewPathname);

                                services.LogMessage(String.Format(
                                    CultureInfo.InvariantCulture,
                                    "Source folder = '{0}'",
                                    DirPath
                                    ));

								// The name part, also for a root such as 'C:\*.txt'.
								string SearchPattern = Path.GetFileName(strNewPathname);

                                services.LogMessage(
                                    "Search pattern = " + SearchPattern);

								DirectoryInfo infoFolder = new DirectoryInfo(DirPath);
								FileInfo[] FileInfos = infoFolder.GetFiles(
									SearchPattern);

                                services.LogMessage(String.Format(
                                    CultureInfo.InvariantCulture,
                                    "The pattern yields {0} items.",
                                    FileInfos.Length
                                    ));

								// An empty match count skips the item without creating the
								// destination folder.
								if (FileInfos.Length == 0)
									break;

                                if (!this.EnsureDestinationFolderExists(
                                    destFolder, services) )
                                    {
                                    // We've already written an error message to
                                    // the log file.

                                    return;
                                    }

								this.CopyFileSystemInfos(
									FileInfos,
									destFolder,
									false,
									outgoingFS,
									services
									);
								}

							catch (Exception e)
								{
                                services.LogErrorMessage(
                                    "Failed to copy the files/folders indicated by the wildcard specification.  "
                                        + e.Message);

								if (services.TreatErrorsAsFatal)
									{
									services.TerminateJob();
									return;
									}
								}

							break;

						// Other statuses, such as a missing path, are not errors here; the status
						// text logged above already gives the reason.
						default:

                            // No need to write a status message.

                            services.LogMessage(
                                "Can't copy the item; its status indicates why not.");

							break;
						}
                    }
                finally
                    {
                    // Closes the per-item log activity on every path out, including the early
                    // returns inside the switch.
                    services.EndLogActivity();
                    }
				}
			}


		//*********************************************************************
		//  Method: EnsureDestinationFolderExists()
		//
		/// <summary>
		/// Ensures that the destination folder exists.
		/// </summary>
		///
		/// <param name="destFolder">
		/// The path to the destination folder.
		/// </param>
		///
        /// <param name="services">
        /// The services the module can use during execution.
		/// </param>
		///
		/// <returns>
		/// true if the folder exists or was successfully created.  false if the
		/// folder doesn't exist and an error occurred while creating it.
		/// </returns>
		//*********************************************************************

		private bool
		EnsureDestinationFolderExists
			(
			string destFolder,
            IModuleRuntimeServices services
			)
			{
			// The flag caches success for the rest of one CopyFileSetToFolder run; it is reset
			// there so that each run checks the disk again.
			if (m_destinationFolderExists)
				return (true);

			if ( Directory.Exists(destFolder) )
				{
				m_destinationFolderExists = true;
				return (true);
				}

            services.LogMessage(String.Format(
                CultureInfo.InvariantCulture,
                "Creating destination folder '{0}'",
                destFolder
                ));

			try
				{
                // The folder is created by passing a made-up file path inside it; the file itself
                // is not written here.
                Helper.CreateFolderForFile(Path.Combine(destFolder, "dummy.txt"));
				m_destinationFolderExists = true;
				return (true);
				}
			catch (Exception e)
				{
                services.LogErrorMessage(
                    "Failed to create the destination folder.  " + e.Message);

                services.LogMessage(
                    "Can't continue copying the FileSet because the destination folder couldn't be created.");

                // Returns false in both cases; the caller then stops the whole FileSet, not just
                // this item.
                if (services.TreatErrorsAsFatal)
                    {
                    services.TerminateJob();
                    }

                return (false);
				}
			}


		//*********************************************************************
		//  Method: CopyFileSystemInfos()
		//
		/// <summary>
		/// Copies a list of IO.FileSystemInfo objects to a destination folder.
		/// </summary>
        ///
        /// <param name="infos">
        /// Array of FileSystemInfo objects to be copied.
        /// </param>
        ///
		/// <param name="destFolder">
        /// Pathname of the folder to copy to.  The folder exists.
		/// </param>
		///
        /// <param name="includeSubfolders">
        /// true to copy subfolders also.
        /// </param>
        /// 
        /// <param name="outgoingFS">
        /// The step's outgoing FileSet object.  Pathnames of copied files
        /// are added to this FileSet.
        /// </param>
		///
        /// <param name="services">
        /// The services the module can use during execution.
		/// </param>
		//*********************************************************************

		private void
		CopyFileSystemInfos
			(
			FileSystemInfo[] infos,
			string destFolder,
            bool includeSubfolders,
			FileSet outgoingFS,
            IModuleRuntimeServices services
			)
			{
			foreach (FileSystemInfo info in infos)
				{
				// Checked before each entry so that a cancel or terminate stops the copy between
				// files, not in the middle of one.
				if (services.IsCancelledOrTerminated)
					break;

				FileInfo infoFile = info as FileInfo;

				if (infoFile != null)
					{
					try
						{
						// Only the file name is kept, so files with the same name from different
						// source folders overwrite or skip each other in one flat destination
						// folder.
						string strDestPath = Path.Combine(destFolder,
							infoFile.Name);

                        switch (m_overwriteMode)
                            {
                            case OverwriteMode.Always:
                            // Any value outside the enum falls back to overwriting, the same as
                            // the Load default.
                            default:

                                infoFile.CopyTo(strDestPath, true);

                                services.LogMessage(String.Format(
                                    CultureInfo.InvariantCulture,
                                    "Copied '{0}' to '{1}'.",
                                    infoFile.FullName, strDestPath
                                    ));

                                break;

                            case OverwriteMode.Never:

                                if ( !File.Exists(strDestPath) )
                                    {
                                    // Overwrite is false, so a file that appears between the check
                                    // and the copy throws and is logged as a failed copy.
                                    infoFile.CopyTo(strDestPath, false);

                                    services.LogMessage(String.Format(
                                        CultureInfo.InvariantCulture,
                                        "Copied '{0}' to '{1}'.",
                                        infoFile.FullName, strDestPath
                                        ));
                                    }
                                else
                                    {
                                    services.LogMessage(String.Format(
                                        CultureInfo.InvariantCulture,
                                        "'{0}' not copied because the destination file already exists.",
                                        infoFile.FullName
                                        ));
                                    }

                                break;

                            case OverwriteMode.IfLater:

                                if ( !File.Exists(strDestPath) )
                                    {
                                    // Overwrite is true even though the file was just found
                                    // missing, so a file that appears in between does not make the
                                    // copy fail.
                                    infoFile.CopyTo(strDestPath, true);

                                    services.LogMessage(String.Format(
                                        CultureInfo.InvariantCulture,
                                        "Copied '{0}' to '{1}'.",
                                        infoFile.FullName, strDestPath
                                        ));
                                    }
                                else
                                    {
                                    // Both times come from the same call, so both are local times
                                    // and the comparison is consistent.
                                    DateTime dtSource =
                                        File.GetLastWriteTime(infoFile.FullName);

                                    DateTime dtDest =
                                        File.GetLastWriteTime(strDestPath);

                                    // Only a strictly newer last write time copies; equal times
                                    // leave the destination alone.
                                    if (dtSource > dtDest)
                                        {
                                        infoFile.CopyTo(strDestPath, true);

                                        services.LogMessage(String.Format(
                                            CultureInfo.InvariantCulture,
                                            "Copied '{0}' to '{1}'.",
                                            infoFile.FullName, strDestPath
                                            ));
                                        }
                                    else
                                        {
                                        services.LogMessage(String.Format(
                                            CultureInfo.InvariantCulture,
                                            "'{0}' not copied because the source file is not more recent than the destination file.",
                                            infoFile.FullName
                                            ));
                                        }
                                    }

                                break;
                            }

                        // Reached for every file with no exception, including ones skipped under
                        // Never or IfLater, so the outgoing FileSet lists the destination path
                        // even when that file was left untouched.
                        outgoingFS.Add(new FileSetItem(strDestPath));

                        services.LogMessage(
                            "Destination file added to the step's outgoing FileSet.");
						}
					catch (Exception e)
						{
                        services.LogErrorMessage(
                            "Failed to copy the file.  " + e.Message);

						if (services.TreatErrorsAsFatal)
							{
							services.TerminateJob();
							// Breaks only the loop over infos; callers then see
							// IsCancelledOrTerminated and stop too.
							break;
							}
						}
					}

				// Runs even after the file branch, but a FileInfo never casts to DirectoryInfo, so
				// only one branch acts per entry.
				DirectoryInfo infoFolder = info as DirectoryInfo;

				if (infoFolder != null)
					{
					string strSubfolderPath;

					// First, copy all files in this folder.

					try
						{
                        // Files of this folder go straight into destFolder, and includeSubfolders
                        // is false here so only files are walked; a failure to list them is
                        // logged, and unless errors are fatal the subfolders are still tried.
                        this.CopyFileSystemInfos(
							infoFolder.GetFiles(),
							destFolder,
							false,
							outgoingFS,
							services
							);
                        }
					catch (Exception e)
						{
                        services.LogErrorMessage(String.Format(CultureInfo.InvariantCulture,
                            "Failed to copy the files of folder '{0}'.  {1}", infoFolder.FullName, e.Message));

						if (services.TreatErrorsAsFatal)
							{
							services.TerminateJob();
							return;
							}
						}

					if (services.IsCancelledOrTerminated)
						break;

                    // Leaving here ends the whole foreach over infos, not just this folder, so any
                    // later entries in infos are not copied; every caller passes a folder as the
                    // only or last entry.
                    if (!includeSubfolders)
                        break;

					// Now copy all subfolders, recursively.

					DirectoryInfo[] subfolders = new DirectoryInfo[0];

					try
						{
						subfolders = infoFolder.GetDirectories();
						}
					catch (Exception e)
						{
                        services.LogErrorMessage(String.Format(CultureInfo.InvariantCulture,
                            "Failed to list the subfolders of folder '{0}'.  {1}", infoFolder.FullName, e.Message));

						if (services.TreatErrorsAsFatal)
							{
							services.TerminateJob();
							return;
							}
						subfolders = new DirectoryInfo[0];
						}

					foreach (DirectoryInfo subfolder in subfolders)
						{
						if (services.IsCancelledOrTerminated)
							return;

						strSubfolderPath = Path.Combine(destFolder, subfolder.Name);

						// Ensure the subfolder exists in the destination folder.

						try
							{
							// The dummy file name only marks the folder to create; the folder is
							// made before recursing because the recursive call copies straight
							// into it.
							Helper.CreateFolderForFile(
								Path.Combine(strSubfolderPath, "dummy.txt"));
							}
						catch (Exception e)
							{
                            services.LogErrorMessage(
                                "Failed to create a destination subfolder.  " + e.Message);

							if (services.TreatErrorsAsFatal)
								{
								services.TerminateJob();
								return;
								}

							// The failed subfolder is skipped with its whole subtree, and the
							// remaining siblings are still processed.
							continue;
							}

                        // The subfolder is passed with strSubfolderPath as its target and
                        // includeSubfolders true, so its own files land in the mirrored folder and
                        // the walk goes on to every depth.
                        CopyFileSystemInfos(
							new FileSystemInfo[] {subfolder},
							strSubfolderPath,
							true,
							outgoingFS,
							services
							);
						}
					}
				}
			}


		//*********************************************************************
		//  Private variables
		//*********************************************************************

        # region Private variables

        bool m_sourceIncomingFileSet;
        FileSet m_sourceFileSet;
		string m_destinationFolderPath;
		bool m_destinationFolderExists;
		OverwriteMode m_overwriteMode;

		# endregion
		}
	}
