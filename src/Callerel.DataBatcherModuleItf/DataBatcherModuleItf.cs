/*
 * Models one entry of a file set: a pathname plus two flags, kept in sync with an owning FileSet
 * and stored as an "Item" XML element. The property setters call the parent's OnItemChanged only
 * when a value really changes, while Load writes fields directly without notifying. CheckStatus
 * classifies the pathname by text rules, special-folder resolution, an optional base folder and
 * disk lookups. It stores the outcome as an immutable FileSetItemStatusInfo on the item and also
 * returns it. FileSetItemStatusInfo holds the original and resolved pathnames, the base folder
 * used, the status and a fixed label derived from that status.
 */
using System;
using System.IO;
using System.Xml;

namespace Callerel.DataBatcherModuleItf
{
[Serializable]
public sealed class FileSetItem : ICloneable
{

    /// <summary>
    /// Assigned by the owning FileSet through the internal Parent property; while null, changes
    /// notify nobody.
    /// </summary>
    private FileSet m_parent;
    private string m_pathname;
    private bool m_createAsFile;
    private bool m_includeSubfolders;
    /// <summary>
    /// Null until CheckStatus first runs; afterwards it holds the last result and is not cleared
    /// when Pathname or the flags change.
    /// </summary>
    private FileSetItemStatusInfo m_statusInfo;

    /// <summary>
    /// Both flags default to true here, whereas Load passes false as the fallback for
    /// IncludeSubfolders.
    /// </summary>
    public FileSetItem()
	{
		m_parent = null;

		m_pathname = "";
		m_createAsFile = true;
		m_includeSubfolders = true;

		m_statusInfo = null;
    }

	public FileSetItem(string pathname)
    {
		m_parent = null;

		// A null pathname is stored as "", so CheckStatus can call Trim without a null check.
		m_pathname = (pathname == null? "": pathname);
		m_createAsFile = true;
		m_includeSubfolders = true;

		m_statusInfo = null;
    }

	public FileSetItem(string pathname, bool createAsFile)
    {
		m_parent = null;

		m_pathname = (pathname == null? "": pathname);
		m_createAsFile = createAsFile;
		m_includeSubfolders = true;

		m_statusInfo = null;
    }

	public FileSetItem(string pathname, bool createAsFile, bool includeSubfolders)
    {
		m_parent = null;

		m_pathname = (pathname == null? "": pathname);
		m_createAsFile = createAsFile;
		m_includeSubfolders = includeSubfolders;

		m_statusInfo = null;
    }

	/// <summary>
	/// Chains to the default constructor so every field is set, then Load overwrites the pathname
	/// and both flags; the element name check is case-sensitive.
	/// </summary>
	public FileSetItem(XmlElement itemElement) : this()
    {
		if (itemElement == null)
			throw new ArgumentNullException("itemElement");
		if (itemElement.Name != "Item")
			throw new DBModuleItfException("The name of the XML element isn't \"Item\".");

		Load(itemElement);
    }

	public string Pathname
    {
		get
		{
			return m_pathname;
		}
		set
		{
			// Null is normalised to "" before comparing, so setting null on an item whose pathname
			// is already empty raises no change notification.
			if (value == null)
				value = "";
			if (m_pathname != value)
			{
				m_pathname = value;
				if (m_parent != null)
					m_parent.OnItemChanged(this);
			}
		}
	}

	public bool CreateAsFile
    {
		get
		{
			return m_createAsFile;
		}
		set
		{
			if (m_createAsFile != value)
			{
				m_createAsFile = value;
				if (m_parent != null)
					m_parent.OnItemChanged(this);
			}
		}
	}

	public bool IncludeSubfolders
    {
		get
		{
			return m_includeSubfolders;
		}
		set
		{
			if (m_includeSubfolders != value)
			{
				m_includeSubfolders = value;
				if (m_parent != null)
					m_parent.OnItemChanged(this);
			}
		}
	}

	public FileSetItemStatusInfo StatusInfo
    {
		get
		{
			return m_statusInfo;
		}
	}

	/// <summary>
	/// Save needs a container element, so a throwaway document with an "Items" root is built and
	/// its single "Item" child returned; that element belongs to the new document and must be
	/// imported before being added to another.
	/// </summary>
	public XmlElement XmlElement
    {
		get
		{
			XmlDocument doc = new XmlDocument();
			XmlElement items = doc.CreateElement("Items");
			doc.AppendChild(items);

			Save(doc, items);

			return items.FirstChild as XmlElement;
		}
    }

	/// <summary>
	/// The parent is left null so that edits to the copy never notify the original's set; the
	/// status info is copied as a separate object.
	/// </summary>
	public FileSetItem Clone()
    {
		FileSetItem item = new FileSetItem();

		item.m_parent = null; // Don't clone
		item.m_pathname = m_pathname;
		item.m_createAsFile = m_createAsFile;
		item.m_includeSubfolders = m_includeSubfolders;

		item.m_statusInfo = null;
		if (m_statusInfo != null)
			item.m_statusInfo = m_statusInfo.Clone();

		return item;
    }

    // This is an explicit interface member implementation.
    // This means that the member can only be accessed
    // through an interface instance, in this case, ICloneable.
	object ICloneable.Clone()
    {
		return Clone();
    }

	public FileSetItemStatusInfo CheckStatus()
    {
		return CheckStatus("");
    }

	/// <summary>
	/// Checks run in a fixed order: empty, invalid characters, wildcard placement, resolution
	/// against the base folder, then file and folder existence. Every exit stores its result in
	/// m_statusInfo.
	/// </summary>
	public FileSetItemStatusInfo CheckStatus(string relativeFolderPathname)
    {
		if (m_pathname.Trim().Length == 0)
		{
			m_statusInfo = new FileSetItemStatusInfo(m_pathname, m_pathname, null, FileSetItemStatus.Empty);
			return m_statusInfo;
		}

		if (m_pathname.IndexOfAny(Path.GetInvalidPathChars()) >= 0)
		{
			m_statusInfo = new FileSetItemStatusInfo(m_pathname, m_pathname, null, FileSetItemStatus.Invalid);
			return m_statusInfo;
		}

		// Wildcard specifications.

		bool looksLikeAWildcardSpec = false;
		// Only a backslash counts as a separator and only '*' marks a wildcard. For
		// "C:\Data\*.txt" the last slash is at index 7, no '*' precedes it and one follows, so the
		// path is treated as a wildcard spec.
		int posOfLastSlash = m_pathname.LastIndexOf('\\');
		if (posOfLastSlash == -1)
		{
			if (m_pathname.IndexOf('*') >= 0)
				looksLikeAWildcardSpec = true; // Can't tell for sure at this point
		}
		else
		{
			// Searches indices 0 up to the last slash, so "C:\Da*a\x.txt" becomes Invalid because
			// a '*' appears in the folder part.
			if (m_pathname.IndexOf('*', 0, posOfLastSlash) >= 0)
			{
				m_statusInfo = new FileSetItemStatusInfo(m_pathname, m_pathname, null, FileSetItemStatus.Invalid);
				return m_statusInfo;
			}
			if (m_pathname.IndexOf('*', posOfLastSlash) >= 0)
				looksLikeAWildcardSpec = true; // Can't tell for sure at this point
		}


		// Resolve special folders - environment variables and .NET Special Folders.

		string resolvedPathname;
		// Special-folder resolution happens after the syntax checks, so those checks apply to the
		// unresolved text.
		resolvedPathname = Helper.ResolveSpecialPathname(m_pathname);
		string resolvedPathnameToCheck = resolvedPathname;

		if (!Path.IsPathRooted(resolvedPathname))
		{
			// Without a usable base folder, a relative path is reported as RelativePathname or
			// WildcardSpec with no disk access and no base folder recorded.
			if (relativeFolderPathname == null || relativeFolderPathname.Length == 0 ||
				relativeFolderPathname.IndexOfAny(Path.GetInvalidPathChars()) >= 0)
			{
				FileSetItemStatus status = (looksLikeAWildcardSpec? FileSetItemStatus.WildcardSpec: FileSetItemStatus.RelativePathname);
				m_statusInfo = new FileSetItemStatusInfo(m_pathname, resolvedPathname, null, status);
				return m_statusInfo;
			}
			relativeFolderPathname = Helper.ResolveSpecialPathname(relativeFolderPathname);

			try
			{
				// A wildcard path is only joined to the base folder. Other paths are normalised as
				// well, so base "C:\Work" with "..\Out" becomes "C:\Out".
				if (looksLikeAWildcardSpec)
					resolvedPathnameToCheck = Path.Combine(relativeFolderPathname, resolvedPathname); // Don't call Path.GetFullPath()
				else
					resolvedPathnameToCheck = Path.GetFullPath(Path.Combine(relativeFolderPathname, resolvedPathname));
			}
			catch (Exception)
			{
				// Any failure while combining gives the same result as having no base folder.
				FileSetItemStatus status = (looksLikeAWildcardSpec? FileSetItemStatus.WildcardSpec: FileSetItemStatus.RelativePathname);
				m_statusInfo = new FileSetItemStatusInfo(m_pathname, resolvedPathname, null, status);
				return m_statusInfo;
			}
		}
		else
			relativeFolderPathname = null;

		// Wildcard specs are never looked up on disk.
		if (looksLikeAWildcardSpec)
		{
			m_statusInfo = new FileSetItemStatusInfo(m_pathname, resolvedPathnameToCheck, relativeFolderPathname, FileSetItemStatus.WildcardSpec);
			return m_statusInfo;
		}


		// The item exists on the disk?

		try
		{
			// The file test comes first; each exception type maps to its own status, and anything
			// unlisted becomes Failed.
			FileInfo fileInfo = new FileInfo(resolvedPathnameToCheck);
			if (fileInfo.Exists)
			{
				m_statusInfo = new FileSetItemStatusInfo(m_pathname, resolvedPathnameToCheck, relativeFolderPathname, FileSetItemStatus.File);
				return m_statusInfo;
			}
		}
		catch (System.Security.SecurityException)
		{
			m_statusInfo = new FileSetItemStatusInfo(m_pathname, resolvedPathnameToCheck, relativeFolderPathname, FileSetItemStatus.SecurityError);
			return m_statusInfo;
		}
		catch (ArgumentException)
		{
			m_statusInfo = new FileSetItemStatusInfo(m_pathname, resolvedPathnameToCheck, relativeFolderPathname, FileSetItemStatus.Invalid);
			return m_statusInfo;
		}
		catch (UnauthorizedAccessException)
		{
			m_statusInfo = new FileSetItemStatusInfo(m_pathname, resolvedPathnameToCheck, relativeFolderPathname, FileSetItemStatus.AccessDenied);
			return m_statusInfo;
		}
		catch (PathTooLongException)
		{
			m_statusInfo = new FileSetItemStatusInfo(m_pathname, resolvedPathnameToCheck, relativeFolderPathname, FileSetItemStatus.TooLong);
			return m_statusInfo;
		}
		catch (NotSupportedException)
		{
			m_statusInfo = new FileSetItemStatusInfo(m_pathname, resolvedPathnameToCheck, relativeFolderPathname, FileSetItemStatus.Invalid);
			return m_statusInfo;
		}
		catch (Exception)
		{
			m_statusInfo = new FileSetItemStatusInfo(m_pathname, resolvedPathnameToCheck, relativeFolderPathname, FileSetItemStatus.Failed);
			return m_statusInfo;
		}

		try
		{
			// Reached only when no file exists at the path; this block uses the same
			// exception-to-status mapping.
			DirectoryInfo folderInfo = new DirectoryInfo(resolvedPathnameToCheck);
			if (folderInfo.Exists)
			{
				m_statusInfo = new FileSetItemStatusInfo(m_pathname, resolvedPathnameToCheck, relativeFolderPathname, FileSetItemStatus.Folder);
				return m_statusInfo;
			}
		}
		catch (System.Security.SecurityException)
		{
			m_statusInfo = new FileSetItemStatusInfo(m_pathname, resolvedPathnameToCheck, relativeFolderPathname, FileSetItemStatus.SecurityError);
			return m_statusInfo;
		}
		catch (ArgumentException)
		{
			m_statusInfo = new FileSetItemStatusInfo(m_pathname, resolvedPathnameToCheck, relativeFolderPathname, FileSetItemStatus.Invalid);
			return m_statusInfo;
		}
		catch (UnauthorizedAccessException)
		{
			m_statusInfo = new FileSetItemStatusInfo(m_pathname, resolvedPathnameToCheck, relativeFolderPathname, FileSetItemStatus.AccessDenied);
			return m_statusInfo;
		}
		catch (PathTooLongException)
		{
			m_statusInfo = new FileSetItemStatusInfo(m_pathname, resolvedPathnameToCheck, relativeFolderPathname, FileSetItemStatus.TooLong);
			return m_statusInfo;
		}
		catch (NotSupportedException)
		{
			m_statusInfo = new FileSetItemStatusInfo(m_pathname, resolvedPathnameToCheck, relativeFolderPathname, FileSetItemStatus.Invalid);
			return m_statusInfo;
		}
		catch (Exception)
		{
			m_statusInfo = new FileSetItemStatusInfo(m_pathname, resolvedPathnameToCheck, relativeFolderPathname, FileSetItemStatus.Failed);
			return m_statusInfo;
		}

		// The path is syntactically usable but matches neither a file nor a folder.
		m_statusInfo = new FileSetItemStatusInfo(m_pathname, resolvedPathnameToCheck, relativeFolderPathname, FileSetItemStatus.DoesntExist);
		return m_statusInfo;
	}


	internal FileSet Parent
    {
		get
		{
			return m_parent;
		}
		set
		{
			m_parent = value;
		}
	}

    /// <summary>
    /// Assumes the element is non-null, which only the XML constructor checks. A missing Pathname
    /// attribute yields "". The StringToBool fallbacks differ: true for CreateAsFile, false for
    /// IncludeSubfolders.
    /// </summary>
    internal void Load(XmlElement itemElement)
    {
		m_pathname = itemElement.GetAttribute("Pathname");
		m_createAsFile = Helper.StringToBool(itemElement.GetAttribute("CreateAsFile"), true);
		m_includeSubfolders = Helper.StringToBool(itemElement.GetAttribute("IncludeSubfolders"), false);
    }

	/// <summary>
	/// Appends exactly one "Item" element under items; the flags are written with bool.ToString,
	/// giving "True" or "False".
	/// </summary>
	internal void Save(XmlDocument doc, XmlElement items)
    {
		XmlElement item = doc.CreateElement("Item");
		items.AppendChild(item);

		XmlAttribute attribute;

		attribute = doc.CreateAttribute("Pathname");
		attribute.Value = m_pathname;
		item.Attributes.Append(attribute);

		attribute = doc.CreateAttribute("CreateAsFile");
		attribute.Value = m_createAsFile.ToString();
		item.Attributes.Append(attribute);

		attribute = doc.CreateAttribute("IncludeSubfolders");
		attribute.Value = m_includeSubfolders.ToString();
		item.Attributes.Append(attribute);
    }

}


/// <summary>
/// The constructor is internal and every field is read-only through properties, so a status info
/// cannot be altered after CheckStatus creates it.
/// </summary>
[Serializable]
public sealed class FileSetItemStatusInfo : ICloneable
{
	private string m_originalPathname;
	private string m_resolvedPathname;
	private string m_relativeFolderPathname;
	private FileSetItemStatus m_status;
	private string m_statusText;

    internal FileSetItemStatusInfo(string originalPathname, string resolvedPathname, string relativeFolderPathname, FileSetItemStatus status)
    {
		m_originalPathname = originalPathname;
		m_resolvedPathname = resolvedPathname;
		m_relativeFolderPathname = relativeFolderPathname;
		m_status = status;
		// The label is fixed once here from the status and never recomputed.
		m_statusText = GetStatusText(status);
	}

	public string OriginalPathname
    {
		get
		{
			return m_originalPathname;
		}
	}

	public string ResolvedPathname
    {
		get
		{
			return m_resolvedPathname;
		}
	}

	public string RelativeFolderPathname
	{
		get
		{
			// A null base folder, as set for rooted or unresolved paths, reads as "".
			return (m_relativeFolderPathname == null? "": m_relativeFolderPathname);
		}
	}

	public FileSetItemStatus Status
    {
		get
		{
			return m_status;
		}
	}

	public string StatusText
    {
		get
		{
			return m_statusText;
		}
	}

	public FileSetItemStatusInfo Clone()
    {
		// Goes through the constructor, so the clone's status text is derived again from the same
		// status.
		FileSetItemStatusInfo info = new FileSetItemStatusInfo(m_originalPathname, m_resolvedPathname, m_relativeFolderPathname, m_status);
		return info;
    }

    // This is an explicit interface member implementation.
    // This means that the member can only be accessed
    // through an interface instance, in this case, ICloneable.
	object ICloneable.Clone()
    {
		return Clone();
    }

	/// <summary>
	/// Maps each listed status to a fixed English label; any other value falls through to
	/// "Unknown".
	/// </summary>
	private string GetStatusText(FileSetItemStatus status)
    {
		switch (status)
		{
		case FileSetItemStatus.Unknown:
			return "Unknown";
		case FileSetItemStatus.File:
			return "File";
		case FileSetItemStatus.Folder:
			return "Folder";
		case FileSetItemStatus.DoesntExist:
			return "Doesn't exist";
		case FileSetItemStatus.Empty:
			return "Empty pathname";
		case FileSetItemStatus.WildcardSpec:
			return "Wildcard specification";
		case FileSetItemStatus.Invalid:
			return "Invalid pathname";
		case FileSetItemStatus.RelativePathname:
			return "Relative pathname";
		case FileSetItemStatus.SecurityError:
			return "Security error";
		case FileSetItemStatus.TooLong:
			return "Too long";
		case FileSetItemStatus.AccessDenied:
			return "Access denied";
		case FileSetItemStatus.Failed:
			return "Failed";
		}
		return "Unknown";
    }
}

}
