using System;
using System.Xml;
using System.IO;
using System.Collections;
using System.Reflection;

namespace Callerel.DataBatcherModuleItf
{
	/// <summary>
	/// Ordered list of FileSetItem objects. Each item has at most one owning FileSet through its
	/// Parent, so a single item object is never shared between two sets. Pathname comparisons use
	/// OrdinalIgnoreCase throughout.
	/// </summary>
	[Serializable]
	public sealed class FileSet : IList, ICloneable
	{
		// Delegate declaration.
		public delegate void FileSetModifiedEventHandler(object sender, FileSetModifiedEventArgs e);

		// This is here to allow retrieving the assembly version from another class or application.
		public static Assembly GetAssembly()
		{
			return Assembly.GetExecutingAssembly();
		}

		// Event declaration.
		public event FileSetModifiedEventHandler FileSetModified;

		/// <summary>
		/// Walks the live list by position. Removing items while enumerating can skip entries, and
		/// Current can throw once the list shrinks below the position.
		/// </summary>
		private class FileSetEnumerator : IEnumerator
		{
			private FileSet m_fileSet;
			private int m_position = -1;

			public FileSetEnumerator(FileSet fileSet) 
			{
				m_fileSet = fileSet;
			}

			public bool MoveNext()
			{
				if (m_position < m_fileSet.Count - 1)
				{
					m_position++;
					return true;
				}
				else
					return false;
			}

			public void Reset()
			{
				m_position = -1;
			}

			public object Current
			{ 
				get
				{
					// Current is only valid after MoveNext has returned true. At position -1 the
					// ArrayList indexer throws.
					return m_fileSet.m_items[m_position];
				}
			}			
		}
		
		private ArrayList m_items = null;
		private bool	  m_modified = false;
		
		public FileSet()
		{
			m_items = new ArrayList();
			m_modified = false;
		}			
		
		public int Count
		{
			get { return m_items.Count; }
		}
		
		/// <summary>
		/// Deep copy: every item is cloned so the new set owns its own items. The Modified flag is
		/// copied last, because each Add sets it to true.
		/// </summary>
		public FileSet Clone()
		{
			FileSet fileSet = new FileSet();
			
			foreach (FileSetItem item in m_items)
				fileSet.Add(item.Clone());
			
			fileSet.m_modified = this.m_modified;
						
			return fileSet;
		}
				
		object ICloneable.Clone()
		{
			return this.Clone();
		}
		
		// Retrieves the FileSetItem object at the specified index.
		public FileSetItem this[int index]
		{
			get
			{
				if (index < 0 || index >= m_items.Count)
					throw new ArgumentOutOfRangeException("index", "The index is out of range.");
				return (FileSetItem)m_items[index];
			}
		}
		
		public bool Modified
		{
			get
			{
				return this.m_modified;
			}
			set
			{
				// The event fires only on a real transition. Setting true on a set that is already
				// modified raises nothing, so listeners see one notification per clean/dirty
				// change.
				if (m_modified != value)
				{
					m_modified = value;
					OnFileSetModified(m_modified);
				}
			}
		}
	
		// Read-only property that gets the file set settings as a formatted string.
		public string FormattedXml
		{
			get
			{
				XmlDocument xmlDoc = SaveToXmlDoc();
				string s = Helper.GetXmlNodeAsFormattedString(xmlDoc);
				return s;
			}
		}
		
		public void SetItemAtIndex(FileSetItem item, int index)
		{
			if (index < 0 || index >= m_items.Count)
				throw new ArgumentOutOfRangeException("index", "The index is out of range.");
			if (item == null)
				throw new ArgumentNullException("item");
			// Assigning the same instance is a no-op and does not dirty the set. Otherwise the new
			// item, which must not belong to a FileSet yet, takes over the position and the
			// displaced item is detached.
			if (!(Object.ReferenceEquals(item, m_items[index])))
			{
				if (item.Parent != null)
					throw new ArgumentException("The item already belongs to a FileSet.", "item");
				((FileSetItem)m_items[index]).Parent = null;
				item.Parent = this;
				m_items[index] = item;
				this.Modified = true;
			}
		}
		
		// Returns an IEnumerator interface that can be used to iterate the FileSet collection.
		public IEnumerator GetEnumerator()
		{ 
			return new FileSetEnumerator(this);
		}
		
		public void Clear()
		{
			// An empty set stays unmodified after Clear. Parents are detached before clearing so
			// the removed items can be added to another set.
			if (m_items.Count > 0)
			{
				for (int i=0; i < m_items.Count; i++)
					((FileSetItem)m_items[i]).Parent = null;
				m_items.Clear();
				this.Modified = true;
			}
		}
		
		public void Reset()
		{
			Clear();
		}	
			
		// Adds a FileItem object to the file set. Returns the index where the object was inserted.
		public int Add(FileSetItem item)
		{
			int itemIndex;
			
			if (item == null)
				throw new ArgumentNullException("item");
			// Ownership rule: an item already owned by any set, including this one, is rejected.
			// Use AddCopy to add a duplicate.
			if (item.Parent != null)
				throw new ArgumentException("The item already belongs to a FileSet.", "item");
			// Insert the item.
			item.Parent = this;
			itemIndex = m_items.Add(item);
			Modified = true;
			// Return the index where we inserted the item.
			return itemIndex;
		}
		
		// Adds a FileItem object to the file set. Returns the index where the object was inserted.
		// If 'allowDuplicatePathnames' is set to false, the FileItem item will not we added if there is already a FileItem object with the same pathname.
		public int Add(FileSetItem item, bool allowDuplicatePathnames)
		{
			if (allowDuplicatePathnames)
				return Add(item);
			if (item == null)
				throw new ArgumentNullException("item");
			if (item.Parent != null)
				throw new ArgumentException("The item already belongs to a FileSet.", "item");
			// Look if there is already a file with the same pathname in the list.
			for (int i = 0; i < m_items.Count; i++)
			{
				FileSetItem existingItem = (FileSetItem)m_items[i];
				// Duplicate test is case-insensitive, so "C:\A.txt" and "c:\a.txt" count as the
				// same path. Returns -1 without adding anything.
				if (String.Compare(item.Pathname, existingItem.Pathname, StringComparison.OrdinalIgnoreCase) == 0)
					return -1;
			}
			// Insert the item.
			return Add(item);
		}
		
		// Clones the FileItem object and inserts the clone inside the FileSet.
		public int AddCopy(FileSetItem item)
		{
			if (item == null)
				throw new ArgumentNullException("item");
			return Add(item.Clone());
		}

		// Inserts a FileItem object at the specified position. Returns the index where the object was inserted.
		public int Insert(int index, FileSetItem item)
		{
			// An index at or past the end appends, so Insert(99, x) on a 3-item set returns 3.
			// This branch runs before the null and Parent checks, which are then done by Add.
			if (m_items.Count == 0 || index >= m_items.Count)
				return Add(item);
			if (item == null)
				throw new ArgumentNullException("item");
			if (item.Parent != null)
				throw new ArgumentException("The item already belongs to a FileSet.", "item");
			item.Parent = this;
			// Negative indexes are clamped to the front. The returned index is the actual position
			// used.
			if (index < 0)
				index = 0;
			m_items.Insert(index, item);
			this.Modified = true;
			return index;
		}

		// Inserts a FileItem object at the specified position. Returns the index where the object was inserted.
		// If 'allowDuplicatePathnames' is set to false, the FileItem item will not we added if there is already a FileItem object with the same pathname.
		public int Insert(int index, FileSetItem item, bool allowDuplicatePathnames)
		{
			if (allowDuplicatePathnames)
				return Insert(index, item);
			if (item == null)
				throw new ArgumentNullException("item");
			if (item.Parent != null)
				throw new ArgumentException("The item already belongs to a FileSet.", "item");
			// Look if there is already a file with the same pathname in the list.
			for (int i = 0; i < m_items.Count; i++)
			{
				FileSetItem existingItem = (FileSetItem)m_items[i];
				if (String.Compare(item.Pathname, existingItem.Pathname, StringComparison.OrdinalIgnoreCase) == 0)
					return -1;
			}
			// Insert the item.
			return Insert(index, item);
		}
		
		public int InsertCopy(int index, FileSetItem item)
		{
			if (item == null)
				throw new ArgumentNullException("item");
			return Insert(index, item.Clone());
		}
		
		public int IndexOf(FileSetItem item)
		{
			if (item == null)
				throw new ArgumentNullException("item");
			// An item with no Parent cannot be in any set, so the search is skipped.
			if (item.Parent == null)
				return -1;
			return m_items.IndexOf(item);
		}
		
		public int IndexOf(string pathname)
		{
			if (pathname == null)
				throw new ArgumentNullException("pathname");
			for (int i = 0; i < m_items.Count; i++)
			{
				if (String.Compare(pathname, ((FileSetItem)m_items[i]).Pathname, StringComparison.OrdinalIgnoreCase) == 0)
					return i;
			}
			return -1;
		}
		
		public int IndexOf(FileSetItem item, int startIndex)
		{
			if (item == null)
				throw new ArgumentNullException("item");
			if (startIndex < 0 || startIndex >= m_items.Count)
				throw new ArgumentOutOfRangeException("startIndex", "The starting index is out of range.");
			if (item.Parent == null)
				return -1;
			return m_items.IndexOf(item, startIndex);
		}
		
		public int IndexOf(string pathname, int startIndex)
		{
			if (pathname == null)
				throw new ArgumentNullException("pathname");
			if (startIndex < 0 || startIndex >= m_items.Count)
				throw new ArgumentOutOfRangeException("startIndex", "The starting index is out of range.");
			for (int i = startIndex; i < m_items.Count; i++)
			{
				if (String.Compare(pathname, ((FileSetItem)m_items[i]).Pathname, StringComparison.OrdinalIgnoreCase) == 0)
					return i;
			}
			return -1;
		}

		public int IndexOf(FileSetItem item, int startIndex, int count)
		{
			if (item == null)
				throw new ArgumentNullException("item");
			if (startIndex < 0 || startIndex >= m_items.Count)
				throw new ArgumentOutOfRangeException("startIndex", "The starting index is out of range.");
			if (count < 0)
				throw new ArgumentOutOfRangeException("count", "The count is less than zero.");
			if (item.Parent == null)
				return -1;
			return m_items.IndexOf(item, startIndex, count);
		}
		
		public int IndexOf(string pathname, int startIndex, int count)
		{
			if (pathname == null)
				throw new ArgumentNullException("pathname");
			if (startIndex < 0 || startIndex >= m_items.Count)
				throw new ArgumentOutOfRangeException("startIndex", "The starting index is out of range.");
			if (count < 0)
				throw new ArgumentOutOfRangeException("count", "The count is less than zero.");
			// Unlike the overloads above, the range is checked here. For example, startIndex 2
			// with count 3 on a 4-item list throws.
			if (startIndex + count > m_items.Count)
				throw new ArgumentOutOfRangeException("count", "The count is too big.");
			for (int i = startIndex; i < startIndex + count; i++)
			{
				if (String.Compare(pathname, ((FileSetItem)m_items[i]).Pathname, StringComparison.OrdinalIgnoreCase) == 0)
					return i;
			}
			return -1;
		}

		public int[] IndicesOf(string pathname)
		{
			if (pathname == null)
				throw new ArgumentNullException("pathname");
			ArrayList arrayList = new ArrayList();
			for (int i = 0; i < m_items.Count; i++)
			{
				if (String.Compare(pathname, ((FileSetItem)m_items[i]).Pathname, StringComparison.OrdinalIgnoreCase) == 0)
					arrayList.Add(i);
			}
			// Returns an empty array, never null, when nothing matches.
			if (arrayList.Count == 0)
				return new int[0];
			int[] indices = new int[arrayList.Count];
			arrayList.CopyTo(indices);
			return indices;
		}
		
		public bool Contains(FileSetItem item)
		{
			if (item == null)
				return false;
			return (IndexOf(item) != -1);
		}

		public bool Contains(string pathname)
		{
			if (pathname == null)
				return false;
			return (IndexOf(pathname) != -1);
		}
		
		public void CopyTo(FileSetItem[] array, int arrayIndex)
		{
			m_items.CopyTo(array, arrayIndex);
		}

		public void CopyTo(int index, FileSetItem[] array, int arrayIndex, int count)
		{
			m_items.CopyTo(index, array, arrayIndex, count);
		}

		public void Remove(FileSetItem item)
		{
			// Get the index of the item in the FileSet.
			int itemIndex;
			if (item == null)
				throw new ArgumentNullException("item");
			// Two different exceptions: an item with no Parent, and an item owned by a different
			// set.
			if (item.Parent == null)
				throw new ArgumentOutOfRangeException("item", "The item does not belong to a FileSet.");
			if ((itemIndex = m_items.IndexOf(item)) != -1)
			{
				// Remove the item.
				m_items.RemoveAt(itemIndex);
				item.Parent = null;
				this.Modified = true;
			}
			else
				throw new ArgumentOutOfRangeException("item", "The item does not belong to this FileSet.");
		}

		public void RemoveAt(int index)
		{
			// The indexer performs the range check and throws ArgumentOutOfRangeException.
			FileSetItem item = this[index];
			m_items.Remove(item);
			item.Parent = null;
			this.Modified = true;
		}		
		
		public int RemovePathname(string pathname)
		{
			if (pathname == null)
				throw new ArgumentNullException("pathname");
			// Matches are collected first and removed afterwards, so removing does not shift the
			// indexes still being scanned. Returns how many were removed, and leaves Modified
			// untouched when there were none.
			ArrayList itemsToRemove = new ArrayList();
			for (int i=0; i < m_items.Count; i++)
			{
				if (String.Compare(pathname, ((FileSetItem)m_items[i]).Pathname, StringComparison.OrdinalIgnoreCase) == 0)
					itemsToRemove.Add(m_items[i]);
			}
			if (itemsToRemove.Count == 0)
				return 0;
			foreach (FileSetItem item in itemsToRemove)
			{
				m_items.Remove(item);
				item.Parent = null;
			}
			this.Modified = true;
			return itemsToRemove.Count;
		}
		
		public void Load(string xml)
		{
			if (xml == null)
				throw new ArgumentNullException("xml");
			// An empty string means an empty set and counts as unmodified.
			if (xml.Length == 0)
			{
				Reset();
				this.Modified = false;
				return;
			}
			XmlDocument doc = new XmlDocument();
			// A null resolver stops the parser from fetching external DTDs or entities referenced
			// by the XML.
			doc.XmlResolver = null;
			doc.LoadXml(xml);
			XmlElement rootElement = doc.DocumentElement;
			if (rootElement.Name != @"DataBatcherFileSet")
				throw new DBModuleItfException(@"The name of the root element is invalid (should be ""DataBatcherFileSet"").");
			// Loaded items replace any existing items. They go straight into m_items, so
			// duplicates and the ownership check are not enforced.
			Reset();
			XmlNodeList itemElementList = rootElement.SelectNodes("Items/Item");
			foreach (XmlNode n in itemElementList)
			{
				XmlElement itemElement;
				if ((itemElement = n as XmlElement) != null)
				{
					FileSetItem fileSetItem = new FileSetItem();
					fileSetItem.Load(itemElement);
					this.m_items.Add(fileSetItem);
					fileSetItem.Parent = this;
				}
			}
			this.Modified = false;
		}
		
		public void LoadFromFile(string pathname)
		{
			if (pathname == null)
				throw new ArgumentNullException("pathname");
			if (pathname.Length == 0)
				throw new ArgumentOutOfRangeException("pathname");
			string xml = "";
			StreamReader sr = null;
			try
			{
				sr = File.OpenText(pathname);
				xml = sr.ReadToEnd();
			}
			catch (Exception ex)
			{
				// Every I/O failure is rethrown as DBModuleItfException with only the message
				// kept.
				throw new DBModuleItfException(ex.Message);
			}
			finally
			{
				if (sr != null)
					sr.Close();
			}	
			Load(xml);
		}
		
		public XmlDocument SaveToXmlDoc()
		{
			// Create the XML document that will contain the xml info.
			XmlDocument xmlDoc = new XmlDocument();
			// Create the root element.
			XmlElement rootElement = xmlDoc.CreateElement(@"DataBatcherFileSet");
			xmlDoc.AppendChild(rootElement);
			XmlAttribute attribute = xmlDoc.CreateAttribute("Version");
			// Load checks only the root element name, not this Version attribute.
			attribute.Value = "1.0";
			rootElement.Attributes.Append(attribute);
			// Create the "Items" element.
			XmlElement itemElement = xmlDoc.CreateElement(@"Items");
			rootElement.AppendChild(itemElement);
			// Save the items.
			for (int i=0; i < m_items.Count; i++)
				((FileSetItem)m_items[i]).Save(xmlDoc, itemElement);
			return xmlDoc;
		}
		
		public void SaveToFile(string pathname)
		{
			if (pathname == null)
				throw new ArgumentNullException("pathname");
			if (pathname.Length == 0)
				throw new ArgumentOutOfRangeException("pathname");			
			try
			{
				Helper.CreateFolderForFile(pathname);
			}
			catch (Exception ex)
			{
				throw new DBModuleItfException(ex.Message);
			}
			XmlDocument doc = this.SaveToXmlDoc();
			string docContents = Helper.GetXmlNodeAsFormattedString(doc);
			StreamWriter sw = null;
			try
			{
				sw = File.CreateText(pathname);
				// The declaration is written by hand because the formatted string is produced from
				// the document without one.
				sw.WriteLine(@"<?xml version=""1.0"" encoding=""utf-8"" ?>");
				sw.WriteLine(docContents);
			}
			catch (Exception ex)
			{
				throw new DBModuleItfException(ex.Message);
			}
			finally
			{
				if (sw != null)
					sw.Close();
			}			
			// Cleared only after the write succeeds. A failure leaves the set dirty.
			this.Modified = false;
		}
		
		// If Append is true and the file already exists, the items are appended to the existing file.
		public void SaveToFile(string pathname, bool append)
		{
			if (pathname == null)
				throw new ArgumentNullException("pathname");
			if (pathname.Length == 0)
				throw new ArgumentOutOfRangeException("pathname");			
			bool fileExists;
			try
			{
				fileExists = File.Exists(pathname);
			}
			catch (Exception ex)
			{
				throw new DBModuleItfException(ex.Message);
			}
			// Without append, or when the file is missing, the file is simply overwritten.
			if (!fileExists ||	!append)
			{
				SaveToFile(pathname);
				return;
			}
			FileSet fileSetToAppend = new FileSet();
			try
			{
				// If the existing file cannot be read or parsed, it is overwritten with this set
				// alone, and its previous contents are lost.
				fileSetToAppend.LoadFromFile(pathname);
			}
			catch
			{
				SaveToFile(pathname);
				return;
			}			
			// Copies are appended because the items already belong to this set. Duplicate paths
			// are kept.
			for (int i=0; i < m_items.Count; i++)
				fileSetToAppend.AddCopy((FileSetItem)m_items[i]);
			fileSetToAppend.SaveToFile(pathname);
			this.Modified = false;
		}		
		
		internal void OnItemChanged(FileSetItem item)
		{
			// When an item is changed, always mark the parent FileSet as modified.
			Modified = true;
		}

		internal void OnFileSetModified(bool modified)
		{
			// Invoke the event handler.
			if (FileSetModified != null)
			{
				FileSetModifiedEventArgs e =  new FileSetModifiedEventArgs(modified);
				FileSetModified(this, e);
			}
		}	
			
		// ********** IList implementation **********
		bool IList.IsFixedSize
		{
			get
			{
				return false;
			}
		}
			
		bool IList.IsReadOnly
		{
			get
			{
				return false;
			}
		}
		
		object IList.this[int index]
		{
			get
			{
				return this[index];
			}
			set
			{
				if (index < 0 || index >= m_items.Count)
					throw new ArgumentOutOfRangeException("index", "The index is out of range.");
				if (value == null)
					throw new ArgumentNullException("value");
				// Setting the same instance again does nothing.
				if (Object.ReferenceEquals(m_items[index], value))
					return;				
				FileSetItem item;
				// Try to see if the new object is a FileSetItem object.
				if ((item = value as FileSetItem) != null)
				{
					// We found a FileSetItem object.
					// If the item object belongs to another FileSet, we need to make a copy of it.
					if (item.Parent != null)
						item = item.Clone();
					((FileSetItem)m_items[index]).Parent = null;
					item.Parent = this;
					m_items[index] = item;
					this.Modified = true;
					return;
				}
				string pathname;
				// Try to see if the new object is a string.
				if ((pathname = value as string) != null)
				{
					// We found a string.					
					item = new FileSetItem(pathname);
					((FileSetItem)m_items[index]).Parent = null;
					item.Parent = this;
					m_items[index] = item;
					this.Modified = true;
					return;
				}
				// Else, we got an incompatible type.
				throw new ArgumentException(@"The indexer must be set to a 'FileSetItem' object, or to a string.", "value");
			}
		}
		
		int IList.Add(object value)
		{
			if (value == null)
				throw new ArgumentNullException("value");
			FileSetItem item;
			// Try to see if the new object is a FileSetItem object.
			if ((item = value as FileSetItem) != null)
			{
				// We found a FileSetItem object.
				if (item.Parent == null)
					return Add(item);
				else
					return this.AddCopy(item);
			}
			string pathname;
			// Try to see if the new object is a string.
			if ((pathname = value as string) != null)
				// Create a new FileSetItem object from the string and add it.
				return this.Add(new FileSetItem(pathname));
			// Else, we got an incompatible type.
		  	throw new ArgumentException("The 'Add' method can only add a 'FileSetItem' object or a string to the FileSet collection.", "value");
		}
		
		bool IList.Contains(object value)
		{
			if (value == null)
				return false;
			FileSetItem item;
			// Try to see if the new object is a FileSetItem object.
			if ((item = value as FileSetItem) != null)
				// We found a FileSetItem object.
				return this.Contains(item);
			string pathname;
			// Try to see if the new object is a string.
			if ((pathname = value as string) != null)
				// We found a string.
				return this.Contains(pathname);
			// Else, we got an incompatible type.
			return false;
		}
		
		int IList.IndexOf(object value)
		{
			if (value == null)
				return -1;
			FileSetItem item;
			// Try to see if the new object is a FileSetItem object.
			if ((item = value as FileSetItem) != null)
				// We found a FileSetItem object.
				return this.IndexOf(item);
			string pathname;
			// Try to see if the new object is a string.
			if ((pathname = value as string) != null)
				// We found a string.
				return this.IndexOf(pathname);
			// Else, we got an incompatible type.
			return -1;
		}	
		
		void IList.Insert(int index, object value)
		{
			if (value == null)
				throw new ArgumentNullException("value");
			FileSetItem item;
			// Try to see if the object to add is a FileSetItem object.
			if ((item = value as FileSetItem) != null)
			{
				// We found a FileSetItem object.
				if (item.Parent == null)
					// The item we're adding is not already in a FileSet, so we can add it.
					this.Insert(index, item);
				else
					// The item we're adding is already in another FileSet, so we add a copy of it.
					this.InsertCopy(index, item);
				return;
			}
			string pathname;
			// Try to see if the new object is a string.
			if ((pathname = value as string) != null)
			{
				// We found a string.
				// Create a new FileSetItem object from the string and add it.
				this.Insert(index, new FileSetItem(pathname));
				return;
			}
			// Else, we got an incompatible type.
			throw new ArgumentException("The 'Insert' method can only insert a 'FileSetItem' object or a string into the FileSet collection.", "value");
		}
		
		void IList.Remove(object value)
		{
			if (value == null)
				return;
			FileSetItem item;
			// Try to see if the value to remove is a FileSetItem object.
			if ((item = value as FileSetItem) != null)
			{
				// We found a FileSetItem object.
				try
				{
					// We try to remove it, even if we know it might not already belong to this FileSet.
					Remove(item);
				}
				catch
				{}
				return;
			}
			string pathname;
			// Try to see if the new object is a string.
			if ((pathname = value as string) != null)
			{
				// We found a string.
				RemovePathname(pathname);
				return;
			}
			// Else, we got an incompatible type.
			throw new ArgumentException("The 'Remove' method can only remove a 'FileSetItem' object or a string from the FileSet collection.", "value");
		}
		
		// ********** ICollection implementation **********
		bool ICollection.IsSynchronized
		{
			get
			{
				return false;
			}
		}
		
		object ICollection.SyncRoot
		{
			get
			{
				// The set itself is the lock object. Nothing here locks it, so callers must
				// synchronize externally.
				return this;
			}
		}
		
		void ICollection.CopyTo(Array array, int index)
		{
			m_items.CopyTo(array, index);
		}
	}
}
