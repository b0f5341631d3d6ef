/*
 * Keeps an ordered list of file sources read from and written to configuration XML, along with one
 * selected source. Load clears the list, reads each Source element under a Sources root, hands its
 * child element to LoadNewSource and counts the elements that fail. Save writes the list back,
 * marking the selected entry. Per load, LoadNewSource keeps at most one contained file set and one
 * file set file, using two flags that Load resets. The nested enumerator walks the list by index.
 */
using System;
using System.Xml ;
using System.Collections ;
using Callerel.DataBatcherModuleItf;
namespace Callerel.FileSource {
	internal class Sources : IEnumerable {
		/// <summary>
		/// LoadNewSource sets these once a source of each kind has loaded, and Load clears them, so
		/// later elements of the same kind are dropped during that load.
		/// </summary>
		private bool m_loadedFileSource;
		private bool m_loadedContainedSource;
		private ArrayList m_sources;
		private Source m_selectedSource;
		
		public Sources() {
			m_sources = new ArrayList ();
			m_selectedSource = null;
		}
		public IEnumerator GetEnumerator() {
			return new SourceEnumerator(this);
		}
		
		public int Count { get {
			return m_sources.Count;
		}
		}
		public Source this[int index] {get {
			if (index < 0 || index >= m_sources.Count) {
				throw new System.ArgumentOutOfRangeException("index");
			}
			return (Source) m_sources[index];
		}
		}
		public Source SelectedSource { get {
			return m_selectedSource;
		}
		}
		
		/// <summary>
		/// The new source becomes selected only when it is the first item in the list.
		/// </summary>
		public void AddSource(Source source) {
			m_sources.Add(source);
			if (m_sources.Count == 1) {
				m_selectedSource = source;
			}
		}
		public void SelectSource(int index) {
			m_selectedSource = this[index];
		}
		public void SelectSource(Source source) {
			m_selectedSource = source;
		}
		/// <summary>
		/// Returns how many Source elements threw while loading. Dropped duplicates are not
		/// counted. An empty string leaves an empty list with nothing selected and returns 0, while
		/// malformed XML or a wrong root element throws.
		/// </summary>
		public int Load(string xml) {
			XmlDocument doc;
			XmlNodeList nodeList;
			int failCount;
			
			if (xml == null) {
				throw new System.ArgumentNullException("xml");
			}
			m_sources.Clear();
			m_selectedSource = null;
			if (xml.Length == 0) {
				return 0;
			}
			doc = new XmlDocument();
			doc.LoadXml(xml);
			if (doc.DocumentElement.Name != "Sources") {
				throw new FileSourceException("The name of the root element is invalid (should be \"Sources\").");
			}
			nodeList = doc.DocumentElement.SelectNodes("Source");
			failCount = 0;
			m_loadedContainedSource = false;
			m_loadedFileSource = false;
			foreach (XmlNode node in nodeList) {
				if (node is XmlElement) {
					Source source;
					try {
						source = LoadNewSource((XmlElement) node);
						if (source == null) {
							continue;
						}
					} catch (Exception ) {
						failCount++;
						continue;
					}
					m_sources.Add(source);
					// The first loaded element whose Selected attribute converts to true wins, and
					// any later marked elements are ignored.
					if (m_selectedSource == null && Helper.StringToBool(((XmlElement) node).GetAttribute("Selected"))) {
						m_selectedSource = source;
					}
				}
			}
			// With no marked element, the first loaded source is selected; for three unmarked
			// sources, index 0 is selected.
			if (m_selectedSource == null && m_sources.Count > 0) {
				SelectSource(0);
			}
			return failCount;
		}
		public string Save() {
			XmlDocument doc;
			int count;
			
			doc = new XmlDocument();
			{
				XmlElement elem;
				elem = doc.CreateElement("Sources");
				doc.AppendChild(elem);
				{
					XmlAttribute attr;
					attr = doc.CreateAttribute("Version");
					attr.Value = "1.0";
					elem.Attributes.Append(attr);
				}
				for (count = 0; count < m_sources.Count; count++) {
					XmlElement sourceElem;
					sourceElem = doc.CreateElement("Source");
					elem.AppendChild(sourceElem);
					{
						bool selected;
						XmlAttribute attr;
						// Reference equality means only the selected instance is written as True;
						// all others are written as False.
						selected = System.Object.ReferenceEquals(m_selectedSource, m_sources[count]);
						attr = doc.CreateAttribute("Selected");
						attr.Value = selected.ToString ();
						sourceElem.Attributes.Append(attr);
					}
					((Source) m_sources[count]).Save(doc, sourceElem);
				}
				return doc.OuterXml;
			}
		}
		
		private Source LoadNewSource(XmlElement sourceElement) {
			XmlElement elem;
			// Only the first child is examined, so a first child that is not an element, such as a
			// comment, makes the source fail.
			elem = sourceElement.FirstChild as XmlElement;
			if (elem == null) {
				throw new FileSourceException("The 'Source' element does not have a child element.");
			}
			{
				string name;
				name = elem.Name;
				if (name == "DataBatcherFileSet") {
					ContainedFileSetSource result;
					// Returning null rather than throwing lets Load skip the duplicate without
					// counting it as a failure.
					if (m_loadedContainedSource) {
						return null;
					}
					result = new ContainedFileSetSource();
					result.Load(elem);
					m_loadedContainedSource = true;
					return result;
				}
				if (name == "FileSetFile") {
					FileSetFileSource result;
					if (m_loadedFileSource) {
						return null;
					}
					result = new FileSetFileSource();
					result.Load(elem);
					m_loadedFileSource = true;
					return result;
				}
			}
			throw new FileSourceException("'" + elem.Name
						+ "' is an unknown source.");
		}
		private class SourceEnumerator : IEnumerator {
			private Sources m_sources;
			private int m_position = -1;
			
			public SourceEnumerator(Sources sources)  {
				m_sources = sources;
			}
			
			/// <summary>
			/// Advances from -1 through the last index, reading Count on each call.
			/// </summary>
			public bool MoveNext() {
				if (m_position < m_sources.Count - 1) {
					m_position++;
					return true;
				}
				return false;
			}
			
			public void Reset() {
				m_position = -1;
			}
			
			
			public object Current { get {
				return m_sources.m_sources[m_position];
			}
			}
		}
	}
	
}
