/*
 * Holds an ordered list of file actions and converts it to and from an XML string whose root is
 * "Actions" and whose "Action" children each wrap one element naming the kind of action. Load
 * clears the list, then builds each entry through LoadNewAction, which picks the concrete type by
 * element name and lets that type read its own settings. Per-action failures are counted rather
 * than thrown, so callers decide whether a partial list is acceptable. Save writes the list back
 * in the same order, and each action writes its own content.
 */
using System;
using System.Collections;
using System.Xml;

namespace Callerel.FileSink
{
	/// <summary>
	/// Public collection class of Action objects.
	/// </summary>
	internal class Actions : IEnumerable
	{
		/// <summary>
		/// Keeps actions in insertion order, which is the XML order after Load and the order Save
		/// writes them.
		/// </summary>
		private ArrayList m_actions;


		// ---------------------------------------------------------------
		#region Constructors

		public Actions()
		{
			m_actions = new ArrayList();
		}

		#endregion


		// ---------------------------------------------------------------
		#region Public methods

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

		public void AddAction(Action action)
		{
			m_actions.Add(action);
		}

		public int Load(string xml)
		{
			if (xml == null)
			{
				throw new ArgumentNullException("xml");
			}

			// Clearing before the empty check means an empty string leaves an empty collection and
			// returns 0, with no actions left over from an earlier load.
			m_actions.Clear();
			if (xml.Length == 0)
			{
				// This is a valid case.  Don't throw an exception.
				return 0;
			}

			XmlDocument xmlDoc = new XmlDocument();
			// Malformed XML makes LoadXml throw, and that exception reaches the caller unchanged
			// instead of being counted as a bad action.
			xmlDoc.LoadXml(xml);
			if (xmlDoc.DocumentElement.Name != "Actions")
			{
				throw new FileSinkException(
					"The name of the root element is invalid (should be \"Actions\")."
					);
			}

			// Only direct children named "Action" are matched; other children are ignored and are
			// not counted as bad.
			XmlNodeList actionElements = xmlDoc.DocumentElement.SelectNodes("Action");
			int numBadActions = 0;
			Action action;
			foreach (XmlNode node in actionElements)
			{
				XmlElement actionElement = node as XmlElement;
				if (actionElement != null)
				{
					// Try to load each action element into a new Action object.
					// If any errors occur just increment the error count and
					// keep on trucking.
					try
					{
						action = LoadNewAction(actionElement);
					}
					catch (Exception)
					{
						// Any exception from LoadNewAction, including one from the concrete
						// action's own Load, counts as one bad action and skips that element; for
						// example, three Action elements with one unknown kind leave two actions
						// and return 1.
						numBadActions++;
						continue;
					}

					// Add the new Action object to the collection.
					m_actions.Add(action);
				}
			}

			return numBadActions;
		}

		public string Save()
		{
			XmlDocument xmlDoc = new XmlDocument();

			XmlElement root = xmlDoc.CreateElement("Actions");
			xmlDoc.AppendChild(root);

			XmlAttribute attr = xmlDoc.CreateAttribute("Version");
			attr.Value = "1.0";
			root.Attributes.Append(attr);

			int numActions = m_actions.Count;
			XmlElement actionElement;
			for (int i = 0; i < numActions; ++i)
			{
				actionElement = xmlDoc.CreateElement("Action");
				root.AppendChild(actionElement);

				((Action)m_actions[i]).Save(xmlDoc, actionElement);
			}

			// With no actions this is still an Actions root carrying the Version attribute, not an
			// empty string.
			return xmlDoc.OuterXml;
		}

		#endregion

		// ---------------------------------------------------------------
		#region Private methods

		private Action LoadNewAction(XmlElement actionElement)
		{
			// The 'Action' element has a single child element that represents
			// the action.
			XmlElement actionDetailElement = actionElement.FirstChild as XmlElement;
			// Only FirstChild is checked, so a comment or text node placed first gives null here
			// and the element is rejected even if an element follows it.
			if (actionDetailElement == null)
			{
				throw new FileSinkException(
					"The 'Action' element does not have a child element."
					);
			}

			// Create and initialize the new Action object.
			switch (actionDetailElement.Name)
			{
				case "WriteFilenames":
					WriteFilenamesAction writeAction = new WriteFilenamesAction();
					writeAction.Load(actionDetailElement);
					return writeAction;

				case "SaveFileSet":
					SaveFileSetAction saveAction = new SaveFileSetAction();
					saveAction.Load(actionDetailElement);
					return saveAction;

				default:
					// Load catches this and counts it as a bad action.
					throw new FileSinkException("'" + actionDetailElement.Name + "' is an unknown action.");
			}
		}

		#endregion


		// ---------------------------------------------------------------
		#region ActionEnumerator class

		private class ActionEnumerator : IEnumerator
		{
			/// <summary>
			/// Starts before the first item so that the first MoveNext lands on index 0; Reset
			/// returns here.
			/// </summary>
			private int m_position = -1;
			private Actions m_actions;

			public ActionEnumerator(Actions actions)
			{
				m_actions = actions;
			}

			public bool MoveNext()
			{
				// Count is read on each call, so the walk stops at the last index; with an empty
				// list the first call returns false.
				if (m_position < (m_actions.Count - 1))
				{
					m_position++;
					return true;
				}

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
					// Reads the outer collection's private list directly; it is valid only after
					// MoveNext has returned true.
					return m_actions.m_actions[m_position];
				}
			}
		}

		#endregion
	}
}
