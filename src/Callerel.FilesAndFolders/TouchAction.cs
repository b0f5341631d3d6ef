using System;
using System.IO;
using System.Text;
using System.Globalization;
using System.Xml;
using Callerel.DataBatcherModuleItf;

namespace Callerel.FilesAndFolders
{
	/// <summary>
	/// This class models the Touch action.
	/// </summary>
	internal class TouchAction : Action
	{
	#region Fields

		// Source tab
		// A value indicating whether the action's source FileSet is the step's incoming one.
		private bool m_sourceIncomingFileSet;
		
		// The action's source FileSet, if m_sourceIncomingFileSet does not designate the step's incoming one.
		private FileSet m_sourceFileSet;

		// Touch tab
		private bool m_ignoreFiles;
		private bool m_ignoreFolders;
		private bool m_touchModified;
		private bool m_touchCreated;
		private bool m_touchAccessed;
		private FileTouchMode m_touchMode;
		private bool m_setDate;
		private DateTime m_date;
		private bool m_setTime;
		private DateTime m_time;
		private double m_days;
		private double m_hours;
		private double m_minutes;
		private double m_seconds;
		
	#endregion

	#region Construction

		/// <summary>
		/// Initializes a new instance of the <see cref="TouchAction"/> class.
		/// </summary>
		public TouchAction()
		{
			m_sourceIncomingFileSet = true;
			m_sourceFileSet = new FileSet();
			m_ignoreFiles = false;
			m_ignoreFolders = true;
			m_touchModified = true;
			m_touchCreated = false;
			m_touchAccessed = false;
			m_touchMode = FileTouchMode.SetCurrentDateTime;
			m_setDate = true;
			m_date = DateTime.Now;
			m_setTime = true;
			m_time = DateTime.Now;
			m_days = 0;
			m_hours = 0;
			m_minutes = 0;
			m_seconds = 0;
		}

		#endregion
		
	#region Overridden methods

		/// <summary>
		/// Gets the action name.
		/// </summary>
		/// <value>The action name.</value>
		public override string Name
		{
			get {return "Touch Files";}
		}

		/// <summary>
		/// Gets the text to display associated with the action.
		/// </summary>
		/// <value>The data.</value>
		public override string Data
		{
			get
			{
				// Count wording is singular only for exactly one item; zero items still reads "0
				// file items".
				StringBuilder sb = new StringBuilder();
				if (m_sourceIncomingFileSet)
					sb.Append("Files to touch = files supplied by the previous step.");
				else if (m_sourceFileSet.Count == 1)
					sb.Append("Files to touch = 1 file item.");
				else
					sb.Append(string.Format(CultureInfo.CurrentCulture, "Files to touch = {0} file items.", m_sourceFileSet.Count));
				return sb.ToString();
			}
		}

		/// <summary>
		/// Gets or sets a value indicating whether the source <see cref="Callerel.DataBatcherModuleItf.FileSet"/>
		/// is the step's incoming one.
		/// </summary>
		/// <value>
		/// 	<c>true</c> if the source <see cref="Callerel.DataBatcherModuleItf.FileSet"/> is the step's incoming one; otherwise, <c>false</c>.
		/// </value>
		public bool SourceIncomingFileSet
		{
			get {return m_sourceIncomingFileSet;}
			set {m_sourceIncomingFileSet = value;}
		}

		/// <summary>
		/// Gets or sets the source <see cref="Callerel.DataBatcherModuleItf.FileSet"/>.
		/// </summary>
		/// <value>
		/// The source <see cref="Callerel.DataBatcherModuleItf.FileSet"/>.
		/// </value>
		public FileSet SourceFileSet
		{
			get {return m_sourceFileSet;}
			set
			{
				if (value == null)
					throw new FilesAndFoldersException("Property 'SourceFileSet' must not be set to null.");
				m_sourceFileSet = value;
			}
		}

		/// <summary>
		/// Gets or sets a value indicating whether to ignore any file items in the <see cref="Callerel.DataBatcherModuleItf.FileSet"/>.
		/// </summary>
		/// <value><c>true</c> if files are to be ignored; otherwise, <c>false</c>.</value>
		public bool IgnoreFiles
		{
			get {return m_ignoreFiles;}
			set {m_ignoreFiles = value;}
		}

		/// <summary>
		/// Gets or sets a value indicating whether to ignore any folder items in the <see cref="Callerel.DataBatcherModuleItf.FileSet"/>.
		/// </summary>
		/// <value><c>true</c> if folders are to be ignored; otherwise, <c>false</c>.</value>
		public bool IgnoreFolders
		{
			get {return m_ignoreFolders;}
			set {m_ignoreFolders = value;}
		}

		/// <summary>
		/// Gets or sets a value indicating whether to touch the file item's last modified time.
		/// </summary>
		/// <value><c>true</c> if last modified times are to be touched; otherwise, <c>false</c>.</value>
		public bool TouchModified
		{
			get {return m_touchModified;}
			set {m_touchModified = value;}
		}

		/// <summary>
		/// Gets or sets a value indicating whether to touch the file item's creation time.
		/// </summary>
		/// <value><c>true</c> if creation times are to be touched; otherwise, <c>false</c>.</value>
		public bool TouchCreated
		{
			get {return m_touchCreated;}
			set {m_touchCreated = value;}
		}

		/// <summary>
		/// Gets or sets a value indicating whether to touch the file item's last accessed time.
		/// </summary>
		/// <value><c>true</c> if last accessed times are to be touched; otherwise, <c>false</c>.</value>
		public bool TouchAccessed
		{
			get {return m_touchAccessed;}
			set {m_touchAccessed = value;}
		}

		/// <summary>
		/// Gets or sets the <see cref="FileTouchMode"/> to use when touching file or folder items.
		/// </summary>
		/// <value>The file touch mode.</value>
		public FileTouchMode TouchMode
		{
			get {return m_touchMode;}
			set {m_touchMode = value;}
		}

		/// <summary>
		/// Gets or sets a value indicating whether to set the date that is embedded in the
		/// <see cref="Date"/> property.
		/// </summary>
		/// <value><c>true</c> if the date is to be set; otherwise, <c>false</c>.</value>
		public bool SetDate
		{
			get {return m_setDate;}
			set {m_setDate = value;}
		}
		
		/// <summary>
		/// Gets or sets a date that is used when the <see cref="FileTouchMode.SetSpecifiedDateTime"/>
		/// mode is specified.
		/// </summary>
		/// <value>A date.</value>
		public DateTime Date
		{
			get {return m_date;}
			set {m_date = value;}
		}

		/// <summary>
		/// Gets or sets a value indicating whether to set the time that is embedded in the
		/// <see cref="Time"/> property.
		/// </summary>
		/// <value><c>true</c> if the time is to be set; otherwise, <c>false</c>.</value>
		public bool SetTime
		{
			get {return m_setTime;}
			set {m_setTime = value;}
		}

		/// <summary>
		/// Gets or sets a time that is used when the <see cref="FileTouchMode.SetSpecifiedDateTime"/>
		/// mode is specified.
		/// </summary>
		/// <value>A time.</value>
		public DateTime Time
		{
			get {return m_time;}
			set {m_time = value;}
		}

		/// <summary>
		/// Gets or sets the number of days to increment current date/times by when the
		/// <see cref="FileTouchMode.ModifyCurrentDateTime"/> mode is specified.
		/// </summary>
		/// <value>Number of days.</value>
		public double Days
		{
			get {return m_days;}
			set {m_days = value;}
		}

		/// <summary>
		/// Gets or sets the number of hours to increment current date/times by when the
		/// <see cref="FileTouchMode.ModifyCurrentDateTime"/> mode is specified.
		/// </summary>
		/// <value>Number of hours.</value>
		public double Hours
		{
			get {return m_hours;}
			set {m_hours = value;}
		}

		/// <summary>
		/// Gets or sets the number of minutes to increment current date/times by when the
		/// <see cref="FileTouchMode.ModifyCurrentDateTime"/> mode is specified.
		/// </summary>
		/// <value>Number of minutes.</value>
		public double Minutes
		{
			get {return m_minutes;}
			set {m_minutes = value;}
		}

		/// <summary>
		/// Gets or sets the number of seconds to increment current date/times by when the
		/// <see cref="FileTouchMode.ModifyCurrentDateTime"/> mode is specified.
		/// </summary>
		/// <value>Number of seconds.</value>
		public double Seconds
		{
			get {return m_seconds;}
			set {m_seconds = value;}
		}

		/// <summary>
		/// Loads this <see cref="Callerel.DataBatcherModuleItf.Action"/> from an XML element.
		/// </summary>
		/// <param name="touch">The XML element of the action.</param>
		public override void Load(XmlElement touch)
		{
			// The passed 'touch' element may not be null.

			// First load the action's source FileSet.
			XmlNode node = touch.SelectSingleNode("Source");
			XmlElement source;
			if ((source = node as XmlElement) == null)
				throw new FilesAndFoldersException("The 'Source' XML element is missing.");
			// The incoming flag is read before the FileSet. A missing FileSet element resets the
			// set instead of failing, but a FileSet that is present and unreadable aborts the
			// whole Load.
			m_sourceIncomingFileSet = Helper.StringToBool(source.GetAttribute("IncomingFileSet"));
			node = source.SelectSingleNode("DataBatcherFileSet");
			XmlElement fileSet;
			if ((fileSet = node as XmlElement) == null)
			{
				// Something went wrong with reading the source FileSet, so just reset it.
				m_sourceFileSet.Reset();
			}
			else
			{
				try
				{
					m_sourceFileSet.Load(fileSet.OuterXml);
				}
				catch (Exception e)
				{
					throw new FilesAndFoldersException("Failed to load the source FileSet.  " + e.Message);
				}
			}

			// Start setting default values.  This is so if any part of the loading fails,
			// we still have something in the action.
			m_ignoreFiles = false;
			m_ignoreFolders = true;
			m_touchModified = true;
			m_touchCreated = false;
			m_touchAccessed = false;
			m_touchMode = FileTouchMode.SetCurrentDateTime;
			m_setDate = true;
			m_date = DateTime.Now;
			m_setTime = true;
			m_time = DateTime.Now;
			m_days = 0;
			m_hours = 0;
			m_minutes = 0;
			m_seconds = 0;

			// Read the options.
			node = touch.SelectSingleNode("Options");
			XmlElement options;
			if ((options = node as XmlElement) != null)
			{
				m_ignoreFiles = Helper.StringToBool(options.GetAttribute("IgnoreFiles"));
				// Missing attributes fall back to the defaults passed as second argument; the ones
				// passed without a default presumably fall back to false.
				m_ignoreFolders = Helper.StringToBool(options.GetAttribute("IgnoreFolders"), true);
				m_touchModified = Helper.StringToBool(options.GetAttribute("TouchModified"), true);
				m_touchCreated = Helper.StringToBool(options.GetAttribute("TouchCreated"));
				m_touchAccessed = Helper.StringToBool(options.GetAttribute("TouchAccessed"));
				m_touchMode = StringToFileTouchMode(options.GetAttribute("TouchMode"));
				m_setDate = Helper.StringToBool(options.GetAttribute("SetDate"), true);
				try
				{
					// An unparsable or missing Date leaves DateTime.Now from the reset above, so a
					// bad file quietly shifts the specified date to the load time.
					m_date = DateTime.Parse(options.GetAttribute("Date"), DateTimeFormatInfo.InvariantInfo);
				}
				catch
				{
					// Just ignore bad values.
				}
				m_setTime = Helper.StringToBool(options.GetAttribute("SetTime"), true);
				try
				{
					m_time = DateTime.Parse(options.GetAttribute("Time"), DateTimeFormatInfo.InvariantInfo);
				}
				catch
				{
					// Just ignore bad values.
				}
				m_days = Helper.StringToDouble(options.GetAttribute("Days"), 0);
				m_hours = Helper.StringToDouble(options.GetAttribute("Hours"), 0);
				m_minutes = Helper.StringToDouble(options.GetAttribute("Minutes"), 0);
				m_seconds = Helper.StringToDouble(options.GetAttribute("Seconds"), 0);
			}
		}

		/// <summary>
		/// Saves this action to an XML element.
		/// </summary>
		/// <param name="doc">The XML document holding the element.</param>
		/// <param name="action">The action element to save to.</param>
		public override void Save(XmlDocument doc, XmlElement action)
		{
			// 'doc' may not be null.
			// 'action' may not be null.

			XmlElement touch = doc.CreateElement("Touch");
			action.AppendChild(touch);

			XmlElement src = doc.CreateElement("Source");
			touch.AppendChild(src);

			XmlElement opts = doc.CreateElement("Options");
			touch.AppendChild(opts);

			// InnerXml replaces any existing content, so the FileSet is written before the
			// attribute is added; reversing the order would not remove the attribute, but it keeps
			// the steps clear.
			src.InnerXml = m_sourceFileSet.SaveToXmlDoc().OuterXml;
			XmlAttribute attr = doc.CreateAttribute("IncomingFileSet");
			attr.Value = m_sourceIncomingFileSet.ToString();
			src.Attributes.Append(attr);

			attr = doc.CreateAttribute("IgnoreFiles");
			attr.Value = m_ignoreFiles.ToString();
			opts.Attributes.Append(attr);
			attr = doc.CreateAttribute("IgnoreFolders");
			attr.Value = m_ignoreFolders.ToString();
			opts.Attributes.Append(attr);
			attr = doc.CreateAttribute("TouchModified");
			attr.Value = m_touchModified.ToString();
			opts.Attributes.Append(attr);
			attr = doc.CreateAttribute("TouchCreated");
			attr.Value = m_touchCreated.ToString();
			opts.Attributes.Append(attr);
			attr = doc.CreateAttribute("TouchAccessed");
			attr.Value = m_touchAccessed.ToString();
			opts.Attributes.Append(attr);
			attr = doc.CreateAttribute("TouchMode");
			attr.Value = FileTouchModeToString(m_touchMode);
			opts.Attributes.Append(attr);
			attr = doc.CreateAttribute("SetDate");
			attr.Value = m_setDate.ToString();
			opts.Attributes.Append(attr);
			attr = doc.CreateAttribute("Date");
			// The sortable "s" format with invariant info round-trips through the DateTime.Parse
			// in Load, but sub-second parts are dropped.
			attr.Value = m_date.ToString("s", DateTimeFormatInfo.InvariantInfo);
			opts.Attributes.Append(attr);
			attr = doc.CreateAttribute("SetTime");
			attr.Value = m_setTime.ToString();
			opts.Attributes.Append(attr);
			attr = doc.CreateAttribute("Time");
			attr.Value = m_time.ToString("s", DateTimeFormatInfo.InvariantInfo);
			opts.Attributes.Append(attr);
			attr = doc.CreateAttribute("Days");
			// Invariant culture keeps the decimal point stable across machines; Load parses the
			// same text back.
			attr.Value = m_days.ToString(CultureInfo.InvariantCulture);
			opts.Attributes.Append(attr);
			attr = doc.CreateAttribute("Hours");
			attr.Value = m_hours.ToString(CultureInfo.InvariantCulture);
			opts.Attributes.Append(attr);
			attr = doc.CreateAttribute("Minutes");
			attr.Value = m_minutes.ToString(CultureInfo.InvariantCulture);
			opts.Attributes.Append(attr);
			attr = doc.CreateAttribute("Seconds");
			attr.Value = m_seconds.ToString(CultureInfo.InvariantCulture);
			opts.Attributes.Append(attr);
		}

		/// <summary>
		/// Searches for the specified text.
		/// </summary>
		/// <param name="searchText">The search text.</param>
		/// <returns><c>true</c> if the text was found; otherwise, <c>false</c>.</returns>
		public override bool Find(string searchText)
		{
			// 'searchText' may not be null.
			
			// Search the name.
			if (Name.IndexOf(searchText, StringComparison.InvariantCultureIgnoreCase) >= 0)
				return true;

			// Search the data.
			if (Data.IndexOf(searchText, StringComparison.InvariantCultureIgnoreCase) >= 0)
				return true;
			
			// Search the file items.
			foreach (FileSetItem item in m_sourceFileSet)
			{
				// Paths are compared ordinally, unlike the culture-aware comparison used for the
				// name and data.
				if (item.Pathname.IndexOf(searchText, StringComparison.OrdinalIgnoreCase) >= 0)
					return true;
			}

			// The search text was not found.
			return false;
		}

		/// <summary>
		/// Clones this action.
		/// </summary>
		/// <returns>A cloned action.</returns>
		public override Action Clone()
		{
			// Create the new (cloned) action.
			TouchAction action = new TouchAction();

			// Copy in all the values.
			action.m_sourceIncomingFileSet = m_sourceIncomingFileSet;
			// The FileSet is cloned so that editing the copy's items does not change this action.
			action.m_sourceFileSet = m_sourceFileSet.Clone();
			action.m_ignoreFiles = m_ignoreFiles;
			action.m_ignoreFolders = m_ignoreFolders;
			action.m_touchModified = m_touchModified;
			action.m_touchCreated = m_touchCreated;
			action.m_touchAccessed = m_touchAccessed;
			action.m_touchMode = m_touchMode;
			action.m_setDate = m_setDate;
			action.m_date = m_date;
			action.m_setTime = m_setTime;
			action.m_time = m_time;
			action.m_days = m_days;
			action.m_hours = m_hours;
			action.m_minutes = m_minutes;
			action.m_seconds = m_seconds;

			// Return the action.
			return action;
		}
		
		/// <summary>
		/// Executes this action.
		/// </summary>
		/// <param name="services">The runtime services to be used by the action.</param>
		/// <param name="incomingFS">A incoming <see cref="Callerel.DataBatcherModuleItf.FileSet"/>.</param>
		/// <param name="outgoingFS"><see cref="Callerel.DataBatcherModuleItf.FileSet"/> returning the files produced by the step.</param>
		public override void Execute(IModuleRuntimeServices services, FileSet incomingFS, FileSet outgoingFS)
		{
			// 'services' may not be null.
			// 'incomingFS' may not be null.
			// 'outgoingFS' may not be null.

			// Note which FileSet we're going to use.
			FileSet sourceFS;
			// Both sources are read in the same way. The in-step FileSet is used in place, not
			// copied.
			if (m_sourceIncomingFileSet)
				sourceFS = incomingFS;
			else
				sourceFS = m_sourceFileSet;

			// Start logging.
			services.Progress("Touching files");
			services.StartLogActivity("Touching files");
			if (m_sourceIncomingFileSet)
				services.LogMessage(string.Format(CultureInfo.InvariantCulture, "Source = incoming FileSet, containing {0} items.", sourceFS.Count));
			else
				services.LogMessage(string.Format(CultureInfo.InvariantCulture, "Source = in-step FileSet, containing {0} items.", sourceFS.Count));

			// If the source FileSet has no items, we've nothing to do.
			if (sourceFS.Count == 0)
			{
				services.LogMessage("There are no items in source FileSet.");
				services.EndLogActivity();
				return;
			}

			// If the options indicate that both files and folders are to be excluded,
			// we've nothing to do either.
			if (m_ignoreFiles && m_ignoreFolders)
			{
				services.LogMessage("Both files and folders are to be ignored.  There is nothing for this action to do.");
				services.EndLogActivity();
				return;
			}
			
			// If the options indicate that none of the three attribute is to be touched,
			// we've nothing to do either.
			if (!m_touchModified && !m_touchCreated && !m_touchAccessed)
			{
				services.LogMessage("None of the modified/created/accessed times are to be touched.  There is nothing for this action to do.");
				services.EndLogActivity();
				return;
			}
			
			// If the options indicate that we're going to set specific values,
			// but date and time aren't to be touched, we've nothing to do either.
			if (m_touchMode == FileTouchMode.SetSpecifiedDateTime && !m_setDate && !m_setTime)
			{
				services.LogMessage("Neither the specified date nor the specified time is to be set.  There is nothing for this action to do.");
				services.EndLogActivity();
				return;
			}

			// If the options indicate that we're going to modify the date/times by specified amounts,
			// but none of them are non-zero, we've nothing to do either.
			if (m_touchMode == FileTouchMode.ModifyCurrentDateTime &&
				m_days == 0 && m_hours == 0 && m_minutes == 0 && m_seconds == 0)
			{
				services.LogMessage("The current date/times are not going to be changed in any way.  There is nothing for this action to do.");
				services.EndLogActivity();
				return;
			}

			// Process the FileSet.
			try
			{
				TouchItemsInFileSet(sourceFS, outgoingFS, services);
			}
			finally
			{
				// Finalize.
				services.EndLogActivity();
			}
		}
	#endregion

	#region Internal methods

		/// <summary>
		/// Each item gets its own log activity. The finally block closes it even when processing
		/// throws, which keeps StartLogActivity and EndLogActivity balanced.
		/// </summary>
		private void TouchItemsInFileSet(FileSet sourceFS, FileSet outgoingFS, IModuleRuntimeServices services)
		{
			// 'sourceFS' may not be null.
			// 'outgoingFS' may not be null.
			// 'services' may not be null.

			for (int i = 0; i < sourceFS.Count; i++)
			{
				// Cancellation is checked before every item, and again inside the folder and
				// wildcard walks, so a long tree stops promptly.
				if (services.IsCancelledOrTerminated)
					return;

				FileSetItem item = sourceFS[i];
				services.StartLogActivity(string.Format(CultureInfo.InvariantCulture, "Item #{0}", i + 1));
				services.LogMessage(string.Format(CultureInfo.InvariantCulture, "Pathname = '{0}'", (item.Pathname.Length == 0) ?  "<empty>" : item.Pathname));
				try
				{
					FileSetItemStatusInfo si = item.CheckStatus(services.WorkFolderPathname);
					string pathname = si.ResolvedPathname;
					// Logged only when resolution against the work folder changed the path, which
					// keeps the log short for items that were already absolute.
					if (pathname != item.Pathname)
						services.LogMessage(string.Format(CultureInfo.InvariantCulture, "Resolved the item's pathname to '{0}'.", pathname));
					services.LogMessage("Status = " + si.StatusText);
					switch (si.Status)
					{
						case FileSetItemStatus.File:
							if (!m_ignoreFiles)
								ProcessFile(pathname, outgoingFS, services);
							else
								services.LogMessage("Ignored.");
							break;
						
						case FileSetItemStatus.Folder:
							if (!m_ignoreFolders)
								ProcessFolder(pathname, item.IncludeSubfolders, outgoingFS, services);
							else
								services.LogMessage("Ignored.");
							break;
						
						// Wildcards are not filtered here; ProcessWildcard applies IgnoreFiles and
						// IgnoreFolders to the individual matches.
						case FileSetItemStatus.WildcardSpec:
							ProcessWildcard(pathname, item.IncludeSubfolders, outgoingFS, services);
							break;
						
						default:
							services.LogMessage("Can't touch the item; its status indicates why not.");
							break;
					}
				}
				finally
				{
					services.EndLogActivity();
				}
			}
		}

		private void ProcessFile(string pathname, FileSet outgoingFS, IModuleRuntimeServices services)
		{
			// 'pathname' may not be null.
			// 'outgoingFS' may not be null.
			// 'services' may not be null.

			try
			{
				// Always log if some error was encountered.
				FileInfo fi = new FileInfo(pathname);
				if (TouchFileOrFolder(fi))
				{
					services.LogMessage(string.Format(CultureInfo.InvariantCulture, "Touched file '{0}'.", pathname));
					// Only items whose times actually changed reach the outgoing FileSet; failed
					// items and unchanged items are left out.
					outgoingFS.Add(new FileSetItem(pathname));
					services.LogMessage("File pathname added to the step's outgoing FileSet.");
				}
				else
				{
					services.LogMessage(string.Format(CultureInfo.InvariantCulture, "'{0}' was not touched.", pathname));
				}
			}
			catch (Exception e)
			{
				// Errors are logged per item and the loop carries on, unless the runtime treats
				// errors as fatal, in which case the whole job is terminated.
				services.LogErrorMessage("Failed to process the file.  " + e.Message);
				if (services.TreatErrorsAsFatal)
					services.TerminateJob();
			}
		}

		/// <summary>
		/// The folder itself is touched before its subfolders are listed, so a listing failure is
		/// logged only after the folder has already been changed.
		/// </summary>
		private void ProcessFolder(string pathname, bool includeSubfolders, FileSet outgoingFS, IModuleRuntimeServices services)
		{
			// 'pathname' may not be null.
			// 'outgoingFS' may not be null.
			// 'services' may not be null.

			if (services.IsCancelledOrTerminated)
				return;

			try
			{
				// Always log if some error was encountered.
				DirectoryInfo di = new DirectoryInfo(pathname);
				TouchFolder(di, outgoingFS, services);

				// Process all the contained folders, recursively, if requested.
				if (!includeSubfolders)
					return;
				DirectoryInfo[] folders = di.GetDirectories();
				foreach (DirectoryInfo f in folders)
				{
					if (services.IsCancelledOrTerminated)
						return;
					// Each recursion level has its own try block, so an error in one subfolder is
					// logged and its siblings are still processed unless the job gets terminated.
					ProcessFolder(f.FullName, includeSubfolders, outgoingFS, services);
				}
			}
			catch (Exception e)
			{
				services.LogErrorMessage("Failed to process the folder.  " + e.Message);
				if (services.TreatErrorsAsFatal)
					services.TerminateJob();
			}
		}
		
		private void TouchFolder(DirectoryInfo di, FileSet outgoingFS, IModuleRuntimeServices services)
		{
			// 'di' may not be null.
			// 'outgoingFS' may not be null.
			// 'services' may not be null.

			try
			{
				if (TouchFileOrFolder(di))
				{
					services.LogMessage(string.Format(CultureInfo.InvariantCulture, "Touched folder '{0}'.", di.FullName));
					// Passed on as a folder without its subfolders, so each touched folder stands
					// alone; subfolders that were touched get their own entries.
					outgoingFS.Add(new FileSetItem(di.FullName, false, false));
					services.LogMessage("Folder pathname added to the step's outgoing FileSet.");
				}
				else
				{
					services.LogMessage(string.Format(CultureInfo.InvariantCulture, "'{0}' was not touched.", di.FullName));
				}
			}
			catch (Exception e)
			{
				services.LogErrorMessage("Failed to process the folder.  " + e.Message);
				if (services.TreatErrorsAsFatal)
					services.TerminateJob();
			}
		}

		/// <summary>
		/// Reads all three times before writing any, so the return value reflects a real change on
		/// disk. Returns false when every value written equals the one already stored, e.g. modify
		/// mode where the offsets cancel out, or a file system that rounds the new value back to
		/// the old one. Returns false for an unrecognised touch mode without writing anything.
		/// </summary>
		private bool TouchFileOrFolder(FileSystemInfo fsi)
		{
			// 'fsi' may not be null.
			
			DateTime lwt = fsi.LastWriteTime;
			DateTime ct = fsi.CreationTime;
			DateTime lat = fsi.LastAccessTime;
			if (m_touchMode == FileTouchMode.SetCurrentDateTime)
			{
				// One timestamp is taken so that every attribute touched on this item gets the
				// same value; separate Now calls could differ by a tick.
				DateTime cdt = System.DateTime.Now;
				if (m_touchModified)
					fsi.LastWriteTime = cdt;
				if (m_touchCreated)
					fsi.CreationTime = cdt;
				if (m_touchAccessed)
					fsi.LastAccessTime = cdt;
			}
			else if (m_touchMode == FileTouchMode.SetSpecifiedDateTime)
			{
				DateTime dt;
				if (m_touchModified)
				{
					dt = fsi.LastWriteTime;
					dt = SetDateTime(dt);
					fsi.LastWriteTime = dt;
				}
				if (m_touchCreated)
				{
					dt = fsi.CreationTime;
					dt = SetDateTime(dt);
					fsi.CreationTime = dt;
				}
				if (m_touchAccessed)
				{
					dt = fsi.LastAccessTime;
					dt = SetDateTime(dt);
					fsi.LastAccessTime = dt;
				}
			}
			else if (m_touchMode == FileTouchMode.ModifyCurrentDateTime)
			{
				DateTime dt;
				if (m_touchModified)
				{
					dt = fsi.LastWriteTime;
					dt = ModifyDateTime(dt);
					fsi.LastWriteTime = dt;
				}
				if (m_touchCreated)
				{
					dt = fsi.CreationTime;
					dt = ModifyDateTime(dt);
					fsi.CreationTime = dt;
				}
				if (m_touchAccessed)
				{
					dt = fsi.LastAccessTime;
					dt = ModifyDateTime(dt);
					fsi.LastAccessTime = dt;
				}
			}
			else
			{
				// This should never happen.
				return false;
			}
			
			// Refresh to get the modified info values.
			fsi.Refresh();
				
			// If the file has been updated, return true.
			if (lwt != fsi.LastWriteTime || ct != fsi.CreationTime || lat != fsi.LastAccessTime)
				return true;

			return false;
		}

		/// <summary>
		/// Combines the configured date and time parts with the item's existing value. Example:
		/// with only SetTime on, m_time 14:30:00 and dt 2020-03-05 09:12:44 give 2020-03-05
		/// 14:30:00. Milliseconds are always dropped, and the result is always marked Local. With
		/// both flags off dt comes back unchanged, but Execute stops before this in that case.
		/// </summary>
		private DateTime SetDateTime(DateTime dt)
		{
			// dt may hold any value.
			if (m_setDate && m_setTime)
				return new DateTime(m_date.Year, m_date.Month, m_date.Day, m_time.Hour, m_time.Minute, m_time.Second, DateTimeKind.Local);
			if (m_setDate && !m_setTime)
				return new DateTime(m_date.Year, m_date.Month, m_date.Day, dt.Hour, dt.Minute, dt.Second, DateTimeKind.Local);
			if (!m_setDate && m_setTime)
				return new DateTime(dt.Year, dt.Month, dt.Day, m_time.Hour, m_time.Minute, m_time.Second, DateTimeKind.Local);
			return dt;
		}

		/// <summary>
		/// Offsets are applied one after another and may be fractional or negative, e.g. Days 1.5
		/// and Hours -2 move 10:00 to 16:00 on the next day. AddDays and the others throw
		/// ArgumentOutOfRangeException if the result leaves the DateTime range; the caller's catch
		/// turns that into a logged error.
		/// </summary>
		private DateTime ModifyDateTime(DateTime dt)
		{
			// dt may hold any value.
			dt = dt.AddDays(m_days);
			dt = dt.AddHours(m_hours);
			dt = dt.AddMinutes(m_minutes);
			dt = dt.AddSeconds(m_seconds);
			return dt;
		}

		/// <summary>
		/// Splits the spec into a folder and a file-name pattern; the pattern is applied to files
		/// and to folder names in that folder. When recursing, the same pattern is re-rooted in
		/// each subfolder, so matches are found at every depth. A failure anywhere stops this
		/// call's remaining work, but folders already processed keep their changes.
		/// </summary>
		private void ProcessWildcard(string wildcard, bool includeSubfolders, FileSet outgoingFS, IModuleRuntimeServices services)
		{
			// 'wildcard' may not be null.
			// 'outgoingFS' may not be null.
			// 'services' may not be null.
			
			try
			{
				string directory = Path.GetDirectoryName(wildcard);
				string search = Path.GetFileName(wildcard);
				DirectoryInfo di = new DirectoryInfo(directory);

				// Work with any files selected by the spec
				if (!m_ignoreFiles)
				{
					FileInfo[] files = di.GetFiles(search);
					foreach (FileInfo file in files)
					{
						if (services.IsCancelledOrTerminated)
							return;
						ProcessFile(file.FullName, outgoingFS, services);
					}
				}
				
				// Work with any subdirectories selected by the spec.
				if (!m_ignoreFolders)
				{
					DirectoryInfo[] dirs = di.GetDirectories(search);
					foreach (DirectoryInfo dir in dirs)
					{
						if (services.IsCancelledOrTerminated)
							return;
						// Matched folders are touched on their own, never with their contents,
						// because includeSubfolders here means searching subfolders for the
						// pattern.
						ProcessFolder(dir.FullName, false, outgoingFS, services);
					}
				}

				// Process all subdirectories that should be processed recursively.
				if (!includeSubfolders)
					return;
				// All subfolders are listed here, not just the ones matching the pattern, so
				// matches nested below non-matching folders are still reached.
				DirectoryInfo[] allDirs = di.GetDirectories();
				foreach (DirectoryInfo dir in allDirs)
				{
					if (services.IsCancelledOrTerminated)
						return;
					ProcessWildcard(Path.Combine(dir.FullName, search), true, outgoingFS, services);
				}
			}
			catch (Exception e)
			{
				services.LogErrorMessage("Failed to process all the files/folders indicated by the wildcard specification.  " + e.Message);
				if (services.TreatErrorsAsFatal)
					services.TerminateJob();
			}
		}

		private string FileTouchModeToString(FileTouchMode mode)
		{
			switch (mode)
			{
				case FileTouchMode.ModifyCurrentDateTime: return "ModifyCurrentDateTime";
				case FileTouchMode.SetCurrentDateTime: return "SetCurrentDateTime";
				case FileTouchMode.SetSpecifiedDateTime: return "SetSpecifiedDateTime";
			}
			// An out-of-range mode is saved as "unknown", which StringToFileTouchMode reads back
			// as SetCurrentDateTime.
			return "unknown";
		}

		/// <summary>
		/// The match is case-sensitive; any unrecognised, empty or null value falls back to
		/// SetCurrentDateTime, the same as the default.
		/// </summary>
		private FileTouchMode StringToFileTouchMode(string s)
		{
			if (s == null || s.Length == 0)
				return FileTouchMode.SetCurrentDateTime;
			switch (s)
			{
				case "SetSpecifiedDateTime": return FileTouchMode.SetSpecifiedDateTime;
				case "ModifyCurrentDateTime": return FileTouchMode.ModifyCurrentDateTime;
			}
			return FileTouchMode.SetCurrentDateTime;
		}

		#endregion
	}
}
