/*
 * Saves an incoming FileSet in one of two ways: through the FileSet's own SaveToFile, or as a
 * plain text file with one pathname per line. Each action holds a pathname, an append flag and an
 * enabled flag, which come from a constructor or from Load reading an XML element, and Save writes
 * them back under the action's own element name. Execute opens a log activity, resolves the
 * pathname and adds a default extension when it has none before writing, and it ends the activity
 * in a finally block. Each failure is logged and ends the job when the services report errors as
 * fatal.
 */
using System;
using System.Globalization;
using System.IO;
using System.Xml;
using Callerel.DataBatcherModuleItf;

namespace Callerel.FileSink
{
	///////////////////////////////////////////////////////////////////////////
	//	SaveFileSetAction

	// The action that saves the incoming FileSet to a FileSet file.

	internal class SaveFileSetAction : Action
	{
		// Data
		private string m_pathname;
		/// <summary>
		/// Passed unchanged as the append argument to FileSet.SaveToFile.
		/// </summary>
		private bool m_append;
		/// <summary>
		/// When false, Execute returns at once and touches neither the log nor the file.
		/// </summary>
		private bool m_enabled;

		// Construction
		public SaveFileSetAction()
		{
			m_pathname = "";
			m_append = false;
			m_enabled = false;
		}
		public SaveFileSetAction(string pathname, bool append, bool enabled)
		{
			// A null pathname is stored as empty so the Length and IndexOf calls in Execute and
			// Find never meet null; an empty pathname makes Execute do nothing.
			m_pathname = pathname == null ? "" : pathname;
			m_append = append;
			m_enabled = enabled;
		}

		// Properties
		public string Pathname
		{
			get
			{
				return m_pathname;
			}
		}
		public bool Append
		{
			get
			{
				return m_append;
			}
		}
		public bool Enabled
		{
			get
			{
				return m_enabled;
			}
		}

		// Action overrides
		public override void Load(XmlElement element)
		{
			// GetAttribute returns an empty string for an absent Append or Enabled attribute, so
			// those two may be left out; the result then depends on how Helper.StringToBool reads
			// an empty string.
			m_append = Helper.StringToBool(element.GetAttribute("Append"));
			m_enabled = Helper.StringToBool(element.GetAttribute("Enabled"));
			XmlAttribute attribute;
			// GetAttributeNode returns null only when the attribute is absent, so a present but
			// empty Pathname is accepted and leaves the action inert.
			attribute = element.GetAttributeNode("Pathname");
			if (attribute == null)
			{
				throw new FileSinkException("The 'Pathname' attribute is missing.");
			}
			m_pathname = attribute.Value;
		}
		public override void Save(XmlDocument doc, XmlElement action)
		{
			XmlElement element = doc.CreateElement("SaveFileSet");
			action.AppendChild(element);
			XmlAttribute pathnameAttribute = doc.CreateAttribute("Pathname");
			pathnameAttribute.Value = m_pathname;
			XmlAttribute appendAttribute = doc.CreateAttribute("Append");
			// bool.ToString writes "True" or "False", which Load reads back through
			// Helper.StringToBool.
			appendAttribute.Value = m_append.ToString();
			XmlAttribute enabledAttribute = doc.CreateAttribute("Enabled");
			enabledAttribute.Value = m_enabled.ToString();
			element.Attributes.Append(pathnameAttribute);
			element.Attributes.Append(appendAttribute);
			element.Attributes.Append(enabledAttribute);
		}
		public override void Execute(IModuleRuntimeServices services, FileSet incomingFS)
		{
			// This check comes before StartLogActivity, so a skipped action opens no activity and
			// needs no EndLogActivity.
			if (!m_enabled || m_pathname.Length == 0)
			{
				return;
			}

			services.StartLogActivity("Saving filenames to FileSet file");
			services.LogMessage(string.Format(CultureInfo.InvariantCulture,
				"File pathname = '{0}'", m_pathname));
			services.Progress("Saving filenames to FileSet file");

			// The outer finally pairs EndLogActivity with StartLogActivity on every exit,
			// including the early return after a bad pathname.
			try
			{
				string pathname;
				try
				{
					pathname = Helper.ResolveSpecialOrRelativePathname(m_pathname, services);
				}
				catch (Exception ex)
				{
					services.LogErrorMessage("The file's pathname is invalid.  " + ex.Message);
					if (services.TreatErrorsAsFatal)
					{
						services.TerminateJob();
					}
					// With no resolved pathname there is nothing to write to, so this returns even
					// when errors are not fatal.
					return;
				}

				if (pathname != m_pathname)
				{
					services.LogMessage(string.Format(CultureInfo.InvariantCulture, 
						"Resolved the file's pathname to '{0}'.", pathname));
				}

				// No extension? -> default to .dbfs
				string strExt = Path.GetExtension(pathname);
				// Path.GetExtension gives an empty string when there is no extension, so
				// "C:\out\batch" becomes "C:\out\batch.dbfs", and "report." also counts as having
				// none and becomes "report..dbfs".
				if (strExt == null || strExt.Length == 0)
				{
					pathname += ".dbfs";
					services.LogMessage("The file's pathname has no extension; using the default .dbfs extension.");
				}

				try
				{
					incomingFS.SaveToFile(pathname, m_append);
					if (m_append)
					{
						services.LogMessage("Appended the filenames to file.");
					}
					else
					{
						services.LogMessage("Saved the filenames to file.");
					}
				}
				catch (Exception ex)
				{
					// When errors are not fatal, the failure is only logged and Execute returns
					// normally.
					services.LogErrorMessage("Failed to save the filenames to FileSet file.  " + ex.Message);
					if (services.TreatErrorsAsFatal)
					{
						services.TerminateJob();
					}
				}
			}
			finally
			{
				services.EndLogActivity();
			}
		}
		/// <summary>
		/// This is an ordinal, case-insensitive substring test, so "BATCH" matches
		/// "c:\out\batch.dbfs", and an empty searchText matches at index 0.
		/// </summary>
		public override bool Find(string searchText)
		{
			// Search our 'Pathname' attribute.
			if (m_pathname.IndexOf(searchText, StringComparison.OrdinalIgnoreCase) >= 0)
			{
				return true;
			}
			return false;
		}
	}

	///////////////////////////////////////////////////////////////////////////
	//	WriteFilenamesAction

	// The action that writes the incoming FileSet to a plain text file.

	internal class WriteFilenamesAction : Action
	{
		// Data
		private string m_pathname;
		private bool m_append;
		private bool m_enabled;

		// Construction
		public WriteFilenamesAction()
		{
			m_pathname = "";
			m_append = false;
			m_enabled = false;
		}
		public WriteFilenamesAction(string pathname, bool append, bool enabled)
		{
			// Null becomes empty here for the same reason as in SaveFileSetAction.
			m_pathname = pathname == null ? "" : pathname;
			m_append = append;
			m_enabled = enabled;
		}

		// Properties
		public string Pathname
		{
			get
			{
				return m_pathname;
			}
		}
		public bool Append
		{
			get
			{
				return m_append;
			}
		}
		public bool Enabled
		{
			get
			{
				return m_enabled;
			}
		}

		// Action overrides
		public override void Load(XmlElement element)
		{
			m_append = Helper.StringToBool(element.GetAttribute("Append"));
			m_enabled = Helper.StringToBool(element.GetAttribute("Enabled"));
			XmlAttribute attribute;
			// An absent Pathname throws, while a missing Append or Enabled attribute does not.
			attribute = element.GetAttributeNode("Pathname");
			if (attribute == null)
			{
				throw new FileSinkException("The 'Pathname' attribute is missing.");
			}
			m_pathname = attribute.Value;
		}
		public override void Save(XmlDocument doc, XmlElement action)
		{
			XmlElement element = doc.CreateElement("WriteFilenames");
			action.AppendChild(element);
			XmlAttribute pathnameAttribute = doc.CreateAttribute("Pathname");
			pathnameAttribute.Value = m_pathname;
			XmlAttribute appendAttribute = doc.CreateAttribute("Append");
			appendAttribute.Value = m_append.ToString();
			XmlAttribute enabledAttribute = doc.CreateAttribute("Enabled");
			enabledAttribute.Value = m_enabled.ToString();
			element.Attributes.Append(pathnameAttribute);
			element.Attributes.Append(appendAttribute);
			element.Attributes.Append(enabledAttribute);
		}
		public override void Execute(IModuleRuntimeServices services, FileSet incomingFS)
		{
			// A disabled action or an empty pathname returns before any logging.
			if (!m_enabled || m_pathname.Length == 0)
			{
				return;
			}

			services.StartLogActivity("Writing filenames to text file");
			services.LogMessage(string.Format(CultureInfo.InvariantCulture, 
				"File pathname = '{0}'", m_pathname));
			services.Progress("Writing filenames to text file");
			try
			{
				string pathname;
				try
				{
					pathname = Helper.ResolveSpecialOrRelativePathname(m_pathname, services);
				}
				catch (Exception ex)
				{
					services.LogErrorMessage("The file's pathname is invalid.  " + ex.Message);
					if (services.TreatErrorsAsFatal)
					{
						services.TerminateJob();
					}
					return;
				}

				if (pathname != m_pathname)
				{
					services.LogMessage(string.Format(CultureInfo.InvariantCulture, 
						"Resolved the file's pathname to '{0}'.", pathname));
				}

				// No extension? -> default to .txt
				string strExt = Path.GetExtension(pathname);
				if (strExt == null || strExt.Length == 0)
				{
					// For example "C:\lists\run" becomes "C:\lists\run.txt".
					pathname += ".txt";
					services.LogMessage("The file's pathname has no extension; using the default .txt extension.");
				}

				try
				{
					// StreamWriter does not create missing directories, so the folder is prepared
					// first; if that fails, the method returns and no writer is ever opened.
					Helper.CreateFolderForFile(pathname);
				}
				catch (Exception ex)
				{
					services.LogErrorMessage("Failed to create the folder in which the file lives.  " + ex.Message);
					if (services.TreatErrorsAsFatal)
					{
						services.TerminateJob();
					}
					return;
				}

				StreamWriter writer = null;
				try
				{
					// With append true, writing starts at the end of an existing file, or a new
					// file is created; with false, an existing file is overwritten. The default
					// encoding is UTF-8 without a byte order mark.
					writer = new StreamWriter(pathname, m_append);
					foreach (FileSetItem item in incomingFS)
					{
						// Each item's Pathname is written on its own line, ended by
						// Environment.NewLine.
						writer.WriteLine(item.Pathname);
					}
					if (m_append)
					{
						services.LogMessage("Appended the filenames to text file.");
					}
					else
					{
						services.LogMessage("Wrote the filenames to text file.");
					}
				}
				catch (Exception ex)
				{
					services.LogErrorMessage("Failed to write the filenames to text file.  " + ex.Message);
					if (services.TreatErrorsAsFatal)
					{
						services.TerminateJob();
					}
				}
				finally
				{
					// writer stays null if the constructor threw, so Close runs only on an opened
					// stream, and closing flushes the buffered lines to disk.
					if (writer != null)
					{
						writer.Close();
					}
				}
			}
			finally
			{
				services.EndLogActivity();
			}
		}
		/// <summary>
		/// Same ordinal, case-insensitive pathname search as SaveFileSetAction.Find.
		/// </summary>
		public override bool Find(string searchText)
		{
			// Search our 'Pathname' attribute.
			if (m_pathname.IndexOf(searchText, StringComparison.OrdinalIgnoreCase) >= 0)
			{
				return true;
			}
			return false;
		}
	}
}
