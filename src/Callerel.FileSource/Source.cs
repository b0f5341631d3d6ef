using System;
using System.Xml;
using  Callerel.DataBatcherModuleItf;

namespace Callerel.FileSource
{
#region Source (base class)
	/// <summary>
	/// Base class for file sources.
	/// </summary>
	internal abstract class Source
	{
		/// <summary>
		/// Loads a source from the source element in the config file.
		/// </summary>
		public abstract void Load(XmlElement element);

		/// <summary>
		/// Saves the source as a child of the given source element in the config file.
		/// </summary>
		public abstract void Save(XmlDocument doc, XmlElement source);

		/// <summary>
		/// Searches this source for the given text.
		/// </summary>
		/// <returns>true if the string was found, false otherwise.</returns>
		public abstract bool Find(string searchText);
	}
#endregion
	
#region ContainedFileSetSource
	/// <summary>
	/// Encapsulates a file set source that contains fileset itself.
	/// </summary>
	internal class ContainedFileSetSource : Source
	{
		/// <summary>
		/// Never null: the constructor sets it and the FileSet setter rejects null, so Load, Save
		/// and Find use it without checks.
		/// </summary>
		private FileSet m_fileSet;
		
		/// <summary>
		/// Constructor.
		/// </summary>
		public ContainedFileSetSource()
		{
			m_fileSet = new FileSet();
		}	
		
		/// <summary>
		/// The file set.
		/// </summary>
		public FileSet FileSet
		{
			get{ return m_fileSet; }
			
			set
			{ 
				// Null is refused here, unlike FileSetFileSource.Pathname, which turns null into
				// an empty string.
				if( value == null )
				{
					throw new FileSourceException("The 'FileSet' property must not be set to null.");	
				}
				
				m_fileSet = value; 
			}
		}

		/// <summary>
		/// Loads a source from the source element in the config file.
		/// </summary>
		public override void Load(XmlElement element)
		{
			try
			{
				// The whole source element, including its own tag, is handed over as XML text, not
				// just its children.
				m_fileSet.Load(element.OuterXml);
			}
			catch( Exception ex )
			{
				// Any failure, whether from parsing or from FileSet, comes out as
				// FileSourceException with only the message kept; the original exception type and
				// stack are lost.
				throw new FileSourceException(ex.Message);
			}
		}
		
		/// <summary>
		/// Saves the source as a child of the given source element in the config file.
		/// </summary>
		public override void Save(XmlDocument doc, XmlElement source)
		{
			// contained fileset file node... it's just a fileset.
			source.InnerXml = m_fileSet.SaveToXmlDoc().OuterXml;
		}

		/// <summary>
		/// Searches this source for the given text.
		/// </summary>
		/// <returns>true if the string was found, false otherwise.</returns>
		public override bool Find(string searchText)
		{
			// An empty file set never matches, so Find returns false.
			foreach( FileSetItem item in m_fileSet)
			{
				// Ordinal case-insensitive match: culture rules play no part, so "FILE" finds
				// "c:\file.txt".
				if( item.Pathname.IndexOf(searchText, StringComparison.OrdinalIgnoreCase) >= 0 )
				{
					// The search string found in a pathname.
					return true;
				}
			}
				
			// The search string wasn't found.
			return false;	
		}
	}
#endregion

#region FileSetFileSource
	/// <summary>
	/// Encapsulates a file set file source.
	/// </summary>
	internal class FileSetFileSource : Source
	{
		private string m_pathname;
		
		/// <summary>
		/// Constructor.
		/// </summary>
		public FileSetFileSource()
		{
			// Starts empty rather than null so Find and Save can use it straight away.
			m_pathname = "";
		}	
		
		/// <summary>
		/// The file set's pathname.
		/// </summary>
		public string Pathname
		{
			get{ return m_pathname; }
			
			set
			{ 
				if( value == null )
				{
					// Null is stored as an empty string, keeping m_pathname non-null for Find and
					// Save.
					value = "";
				}
				
				m_pathname = value; 
			}
		}

		/// <summary>
		/// Loads a source from the source element in the config file.
		/// </summary>
		public override void Load(XmlElement element)
		{
			// GetAttribute returns an empty string, not null, when the attribute is absent, so
			// m_pathname stays non-null.
			m_pathname = element.GetAttribute("Pathname");
		}
		
		/// <summary>
		/// Saves the source as a child of the given source element in the config file.
		/// </summary>
		public override void Save(XmlDocument doc, XmlElement source)
		{
			XmlElement fileset = doc.CreateElement("FileSetFile");
			// The new FileSetFile element is appended, so calling Save twice on one source element
			// leaves two children.
			source.AppendChild(fileset);
			
			// pathname attribute
			XmlAttribute pathnameAttribute = doc.CreateAttribute("Pathname");
			pathnameAttribute.Value = m_pathname;
			fileset.Attributes.Append(pathnameAttribute);
		}

		/// <summary>
		/// Searches this source for the given text.
		/// </summary>
		/// <returns>true if the string was found, false otherwise.</returns>
		public override bool Find(string searchText)
		{
			// An empty search text always matches here, since IndexOf of "" returns 0;
			// FindInStepConfiguration filters that case out first.
			if( m_pathname.IndexOf(searchText, StringComparison.OrdinalIgnoreCase) >= 0 )
			{
				// The search string found in a pathname.
				return true;
			}
			
			// The search string wasn't found.
			return false;	
		}
	}
#endregion
}
