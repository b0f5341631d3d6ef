/*
 * Holds the settings for one batch-file step and converts them to and from an XML string whose
 * root element is "BatchFile". The constructor and Load both start from the same defaults. Load
 * then overrides those defaults with attributes of the root and with an optional TemplateText
 * child element. Save writes the same attributes, plus a Version attribute, and stores the
 * template text in a CDATA section. Find reports whether a search string occurs in any of the
 * three text settings.
 */
using System;

using System.Xml;

using Callerel.DataBatcherModuleItf;

namespace Callerel.BatchFile
{
   internal class StepConfigSettings
   {
   #region Constructors and methods
      public StepConfigSettings(
      )
      {
         // The defaults are: run a specific batch file, all text settings empty, and auto-delete
         // off.
         DefaultState();
      }
   #endregion

   #region Public properties
      public bool  RunSpecificBatchFile
      {
         get  {  return m_runSpecificBatchFile;  }
         set
         {
            m_runSpecificBatchFile = value;
         }
      }

      public string  BatchFilePathnameToRun
      {
         get  {  return m_batchFilePathnameToRun;  }
         set
         {
            // A null value becomes an empty string, so the string fields are never null through
            // the setters; Find and the callers' Length checks rely on this.
            m_batchFilePathnameToRun = (value == null) ? "" : value;
         }
      }

      public string  TemplateText
      {
         get  {  return m_templateText;  }
         set
         {
            m_templateText = (value == null) ? "" : value;
         }
      }

      public string  TemplateFilePathname
      {
         get  {  return m_templateFilePathname;  }
         set
         {
            m_templateFilePathname = (value == null) ? "" : value;
         }
      }

      public bool  AutoDeleteTemplateFile
      {
         get  {  return m_autoDeleteTemplateFile;  }
         set
         {
            m_autoDeleteTemplateFile = value;
         }
      }
   #endregion

   #region Public methods for loading, saving, and import/export
      public void  Load(
         string  xml
      )
      {
         if (xml == null)
            throw new ArgumentNullException("xml");

         // Resetting first means a second Load on the same object keeps nothing from the earlier
         // one, and empty XML leaves only the defaults.
         DefaultState();
         if (xml.Length == 0)
            return;

         //  Load the XML into an XmlDocument object.
         XmlDocument  xd  = new XmlDocument();
         // With no resolver, external DTDs and entities referenced in the XML are not fetched.
         xd.XmlResolver = null;
         xd.LoadXml(xml);

         //  Process the XML.
         if (xd.DocumentElement.Name != "BatchFile")
            throw new BatchFileException(
               "The name of the root element is invalid (should be \"BatchFile\").");

         XmlElement  root  = xd.DocumentElement;

         // The current default is passed as the second argument, so the value read from the
         // attribute is combined with a fallback.
         m_runSpecificBatchFile = Helper.StringToBool(
            root.GetAttribute("RunSpecificBatchFile"), m_runSpecificBatchFile);
         // GetAttribute returns an empty string when the attribute is absent, so a missing
         // pathname reads as empty.
         m_batchFilePathnameToRun = root.GetAttribute("BatchFilePathnameToRun");
         m_templateFilePathname = root.GetAttribute("TemplateFilePathname");
         m_autoDeleteTemplateFile = Helper.StringToBool(
            root.GetAttribute("AutoDeleteTemplateFile"), m_autoDeleteTemplateFile);

         XmlNode  node  = root.SelectSingleNode("TemplateText");
         XmlElement  elem  = node as XmlElement;
         // This reverses the marker that Save writes: stored text "a_end_of_cdata_b" loads as
         // "a]]>b". If there is no TemplateText element, the text stays empty.
         if (elem != null)
            m_templateText = elem.InnerText.Replace("_end_of_cdata_", "]]>");
      }

      public string  Save(
      )
      {
         //  Create a new XmlDocument object.
         XmlDocument  xd  = new XmlDocument();

         // Write the root element, with its attributes.
         XmlElement  root  = xd.CreateElement("BatchFile");
         xd.AppendChild(root);

         XmlAttribute  attr  = xd.CreateAttribute("Version");
         attr.Value = "1.0";
         root.Attributes.Append(attr);

         attr = xd.CreateAttribute("RunSpecificBatchFile");
         // bool.ToString writes "True" or "False".
         attr.Value = m_runSpecificBatchFile.ToString();
         root.Attributes.Append(attr);

         attr = xd.CreateAttribute("BatchFilePathnameToRun");
         attr.Value = m_batchFilePathnameToRun;
         root.Attributes.Append(attr);

         attr = xd.CreateAttribute("TemplateFilePathname");
         attr.Value = m_templateFilePathname;
         root.Attributes.Append(attr);

         attr = xd.CreateAttribute("AutoDeleteTemplateFile");
         attr.Value = m_autoDeleteTemplateFile.ToString();
         root.Attributes.Append(attr);

         //  Write the template text child element.
         XmlElement  elem  = xd.CreateElement("TemplateText");
         root.AppendChild(elem);
         // A CDATA section cannot contain "]]>", so each occurrence is replaced by a marker that
         // Load turns back into "]]>".
         elem.AppendChild(xd.CreateCDataSection(m_templateText.Replace("]]>",
            "_end_of_cdata_")));

         return xd.OuterXml;
      }

      public bool  Find(
         string  searchText
      )
      {
         //  Search all fields in which the user can enter text.

         if (m_batchFilePathnameToRun.IndexOf(searchText, StringComparison.OrdinalIgnoreCase) >= 0)
            return true;

         // The template text is compared using invariant-culture case folding, while the two
         // pathnames are compared ordinally, ignoring case.
         if (m_templateText.IndexOf(searchText, StringComparison.InvariantCultureIgnoreCase) >= 0)
            return true;

         if (m_templateFilePathname.IndexOf(searchText, StringComparison.OrdinalIgnoreCase) >= 0)
            return true;

         return false;
      }
   #endregion

   #region Private methods
      private void  DefaultState(
      )
      {
         m_runSpecificBatchFile = true;
         m_batchFilePathnameToRun = "";
         m_templateText = "";
         m_templateFilePathname = "";
         m_autoDeleteTemplateFile = false;
      }
   #endregion

   #region Private data members
      private bool  m_runSpecificBatchFile;
      private string  m_batchFilePathnameToRun;
      private string  m_templateText;
      private string  m_templateFilePathname;
      private bool  m_autoDeleteTemplateFile;
   #endregion
   }
}
