using System;
using System.Xml;

namespace Callerel.PowerShell
{
    //******************************************************************************************************
    // StepConfigSettings Class
    //
    /// <summary>
    /// Retains the configuration settings for a module step.
    /// </summary>
    internal class StepConfigSettings
    {

        //============================================================
        // StepConfigSettings Constructor (1 of 1)
        //
        /// <summary>
        /// Initializes a new <see cref="StepConfigSettings"/> object.
        /// </summary>
        public StepConfigSettings()
        {
            DefaultState();
        }

        //============================================================
        // ScriptText Property (read-write)
        //
        /// <summary>
        /// Gets or sets the PowerShell script text.
        /// </summary>
        /// <value>
        /// <para>
        /// The text of the PowerShell script.  If empty string, no executable script is defined.
        /// </para>
        /// </value>
        public string ScriptText
        {
            get { return m_scriptText; }
            // Null is stored as an empty string, so Find, Trim and Save never see a null.
            set { m_scriptText = (value == null) ? "" : value; }
        }

        //============================================================
        // Load Method
        //
        /// <summary>
        /// Loads the configuration from an XML string.
        /// </summary>
        /// <param name="xml">
        /// <para>
        /// XML string.  May be empty.
        /// </para>
        /// </param>
        public void Load(string xml)
        {
            if (xml == null)
                throw new ArgumentNullException("xml");

            // Restore default settings in case Load fails.

            DefaultState();

            // Nothing else to do if no XML is supplied.

            if (xml.Length == 0)
                return;

            //----- Load the XML into an XmlDocument/XmlElement tree. -----

            var doc = new XmlDocument();
            // With no resolver, external DTDs and entities are not fetched while parsing.
            doc.XmlResolver = null;
            doc.LoadXml(xml);

            // Validate the root element name.

            if (doc.DocumentElement.Name != "PowerShell")
                throw new PowerShellException(
                    "The name of the root element is invalid (should be \"PowerShell\").");

            //----- Read the script text. -----

            XmlNode node = doc.SelectSingleNode("/PowerShell/ScriptText");
            XmlElement elem;
            // A missing or non-element ScriptText node leaves the script empty without any error.
            if ((elem = node as XmlElement) != null)
                m_scriptText = elem.InnerText;
        }

        //============================================================
        // Save Method
        //
        /// <summary>
        /// Saves the configuration in a XML string.
        /// </summary>
        /// <returns>
        /// <para>
        /// The XML configuration string.
        /// </para>
        /// </returns>
        public string Save()
        {
            var doc = new XmlDocument();
            XmlElement elem;

            elem = doc.CreateElement("PowerShell");
            doc.AppendChild(elem);

            // Attribute: Version

            XmlAttribute attr;

            attr = doc.CreateAttribute("Version");
            // Load does not read this attribute, so changing the value has no effect on reading
            // configurations back.
            attr.Value = "1.0";
            elem.Attributes.Append(attr);

            // Subelement: ScriptText

            XmlElement subelem;

            subelem = doc.CreateElement("ScriptText");
            elem.AppendChild(subelem);
            // InnerText escapes characters such as < and &, so any script text round-trips through
            // Load.
            subelem.InnerText = m_scriptText;

            // Return the generated XML string.

            return doc.OuterXml;
        }

        //============================================================
        // Find Method
        //
        /// <summary>
        /// Attempts to locate the specified text in any specified option that supports it.
        /// </summary>
        /// <param name="searchText">
        /// <para>
        /// The text to search for.  Case-insensitive.
        /// </para>
        /// </param>
        /// <returns>
        /// <para>
        /// True if the text is found in any of the textbox fields that support it; otherwise, false.
        /// </para>
        /// </returns>
        public bool Find(string searchText)
        {
            // Ordinal ignore-case matching finds "Get-Item" when searching for "get-item", with no
            // culture rules applied.
            if (m_scriptText.IndexOf(searchText,
                StringComparison.OrdinalIgnoreCase) >= 0)
                return true;

            return false;
        }

        //============================================================
        // DefaultState Method
        //
        /// <summary>
        /// Sets the configuration to its default state.
        /// </summary>
        private void DefaultState()
        {
            m_scriptText = "";
        }

        //********** Private Member Variables **********

        private string m_scriptText;
    }
}
