using System;
using System.Collections;
using System.IO;
using System.Xml;

namespace Callerel.RegisterDBModule
{
    //*************************************************************************
    //  Class: PluginModuleList
    //
    /// <summary>
    /// Implements a strongly typed collection of
    /// <see cref="PluginModule"/> objects.
    /// </summary>
    //*************************************************************************

    class PluginModuleList : IEnumerable
    {
        #region Constructors

        //*********************************************************************
        //  Constructor: PluginModuleList()
        //*********************************************************************
        /// <summary>
        /// Initializes a new instance of the PluginModuleList class that is
        /// empty.
        /// </summary>
        //*********************************************************************

        //*********************************************************************
        public PluginModuleList()
        {
            // Initialize the object.

            m_pluginModules = new ArrayList();
        }

        #endregion

        #region IEnumerable interface implementation

        //*********************************************************************
        //  Method: GetEnumerator()
        //*********************************************************************
        /// <summary>
        /// Returns an enumerator that can iterate over the plugin modules.
        /// </summary>
        /// 
        /// <returns>
        /// An enumerator object that can iterate over the plugin modules.
        /// </returns>
        //*********************************************************************

        //*********************************************************************
        public IEnumerator GetEnumerator()
        {
            // Each call returns a new enumerator positioned before the first item. The enumerator
            // reads the live list, so changing the list during enumeration is not detected.
            return (new PluginModuleEnumerator(this));
        }

        #endregion

        #region Public Members

        #region Public properties

        //*********************************************************************
        //  Property: Count
        //*********************************************************************
        /// <summary>
        /// Gets the number of plugin modules in the list.
        /// </summary>
        /// 
        /// <value>
        /// The number of plugin modules in the list.
        /// </value>
        //*********************************************************************

        //*********************************************************************
        public int Count
        {
            get
            {
                return (m_pluginModules.Count);
            }
        }

        //*********************************************************************
        //  Property: Item
        //*********************************************************************
        /// <summary>
        /// Gets a specified plugin module in the list.
        /// </summary>
        /// 
        /// <param name="index">
        /// Index into the list of the desired plugin module, starting at zero.
        /// </param>
        /// 
        /// <exception cref="System.ArgumentOutOfRangeException">
        /// Thrown if <i>index</i> is less than zero or greater than or equal to
        /// the number of modules in the collection.
        /// </exception>
        //*********************************************************************

        //*********************************************************************
        public PluginModule this[int index]
        {
            get
            {
                // This check is made before the ArrayList is indexed, so a bad index reports the
                // parameter name "index".
                if (index < 0 || index >= m_pluginModules.Count)
                    throw new ArgumentOutOfRangeException("index");

                return (PluginModule)m_pluginModules[index];
            }
        }

        #endregion

        #region Public methods

        //*********************************************************************
        //  Method: Add
        //*********************************************************************
        /// <summary>
        /// Adds a <see cref="PluginModule"/> to the end of the collection.
        /// </summary>
        /// 
        /// <param name="pm">
        /// The <see cref="PluginModule"/> to add.
        /// </param>
        //*********************************************************************

        //*********************************************************************
        public void Add(PluginModule pm)
        {
            // Add does not check for null or for duplicates. The same identifier and version can
            // be added twice.
            m_pluginModules.Add(pm);
        }

        //*********************************************************************
        //  Method: Clear
        //*********************************************************************
        /// <summary>
        /// Clears the collection.
        /// </summary>
        //*********************************************************************

        //*********************************************************************
        public void Clear()
        {
            if (m_pluginModules.Count > 0)
                m_pluginModules.Clear();
        }

        //*********************************************************************
        //  Method: Load()
        //*********************************************************************
        /// <summary>
        /// Loads the plugin modules list from an XML file.
        /// </summary>
        ///
        /// <param name="pathname">
        /// The pathname to the plugin modules list file.
        /// </param>
        /// 
        /// <param name="ignoreInvalidPluginModules">
        /// true to ignore invalid plugin modules, false to throw an exception
        /// that includes the 1-based index of the invalid plugin module.
        /// </param>
        /// 
        /// <exception cref="System.Xml.XmlException">
        /// Thrown if the plugin modules list couldn't be loaded because an XML
        /// problem was encountered.
        /// </exception>
        //*********************************************************************

        //*********************************************************************
        public void Load(string pathname, bool ignoreInvalidPluginModules)
        {
            XmlDocument oDoc = new XmlDocument();
            // XmlDocument.Load throws XmlException for malformed XML and IO exceptions for a
            // missing file. These propagate unwrapped, and the existing list is left untouched.
            oDoc.Load(pathname);

            // Verify that this is a plugin modules list XML document.

            if (oDoc.DocumentElement.Name != "DataBatcherPluginModulesList")
            {
                // The root name is checked before the collection is cleared, so a wrong file
                // leaves the current list unchanged.
                throw (new RegisterDBModuleException("The name of the root " +
                    "element isn't \"DataBatcherPluginModulesList\".") );
            }

            // Clear the collection.

            m_pluginModules.Clear();

            // Load the plugin module list entries.

            XmlNodeList oModules =
                oDoc.DocumentElement.SelectNodes("Modules/*");

            // Only children of Modules are examined. Errors report i + 1, so the first module is
            // reported as "Plugin module 1".
            for (int i = 0; i < oModules.Count; i ++)
            {
                XmlElement oModuleElement = oModules[i] as XmlElement;

                if (oModuleElement == null ||
                    oModuleElement.Name != "Module")
                {
                    if (! ignoreInvalidPluginModules)
                    {
                        throw (new RegisterDBModuleException(
                            String.Format(
                            System.Globalization.CultureInfo.InvariantCulture,
                            "Plugin module {0} is invalid.\r\n" +
                            "Not an XML element, or an invalid element name " +
                            "(should be \"Module\").",
                            (i + 1).ToString(
                            System.Globalization.CultureInfo.InvariantCulture)
                            ) ) );
                    }
                }

                else
                {
                    try
                    {
                        PluginModule oPluginModule = new PluginModule();
                        // A module is added only after it loads completely, so an ignored bad
                        // entry never leaves a partly loaded object in the list.
                        oPluginModule.Load(oModuleElement);
                        m_pluginModules.Add(oPluginModule);
                    }

                    catch(Exception oException)
                    {
                        // When invalid modules are ignored, the bad entry is skipped. When they
                        // are not, modules loaded before the error stay in the list, because it
                        // was cleared earlier and is not restored.
                        if (ignoreInvalidPluginModules)
                            continue;

                        throw (new RegisterDBModuleException(
                            String.Format(
                            System.Globalization.CultureInfo.InvariantCulture,
                            "Plugin module {0} is invalid.\r\n{1}",
                            (i + 1).ToString(
                            System.Globalization.CultureInfo.InvariantCulture),
                            oException.Message) ) );
                    }
                }
            }
        }

        //*********************************************************************
        //  Method: Save()
        //*********************************************************************
        /// <summary>
        /// Saves the list to a file.
        /// </summary>
        ///
        /// <param name="pathname">
        /// The pathname where the plugin modules list is to be saved.
        /// </param>
        //*********************************************************************

        //*********************************************************************
        public void Save(string pathname)
        {
            // Create the file's folder if necessary.

            try
            {
                // The folder is created before the document is built, so a failure here prevents
                // any file from being written.
                Helper.CreateFolderForFile(pathname);
            }

            catch(Exception oException)
            {
                throw (new RegisterDBModuleException(oException.Message) );
            }

            // Convert the module list to an XML document.

            XmlDocument oDoc = SaveToXmlDoc();

            // Convert truncated empty element tags to full ones, add indents
            // and line breaks to the XML document, and return it as a string.

            string sXmlDoc = Helper.GetXmlNodeAsFormattedString(oDoc);

            StreamWriter oStream = null;

            try
            {
                // File.CreateText writes UTF-8 without a byte-order mark and overwrites any
                // existing file. The declaration is written by hand, so it must stay consistent
                // with that encoding.
                oStream = File.CreateText(pathname);
                oStream.WriteLine("<?xml version=\"1.0\" encoding=\"utf-8\" ?>");
                oStream.WriteLine(sXmlDoc);
            }

            catch(Exception oException)
            {
                throw (new RegisterDBModuleException(oException.Message) );
            }

            finally
            {
                // The stream is closed even after a failed write, which can leave a truncated file
                // behind.
                if (oStream != null)
                    oStream.Close();
            }
        }

        //*********************************************************************
        //  Method: RemoveModule()
        //*********************************************************************
        /// <summary>
        /// Removes one or more plugin modules that have a specified identifier
        /// and possibly a specified version number.
        /// </summary>
        /// 
        /// <param name="moduleId">
        /// The plugin module identifier.
        /// </param>
        /// 
        /// <param name="moduleVersion">
        /// The specified plugin module version, or null to remove all module
        /// versions.
        /// </param>
        /// 
        /// <returns>
        /// The number of plugin modules removed.
        /// </returns>
        /// 
        /// <remarks>
        /// If no matching modules are found, no modules are removed and 0 is
        /// returned.
        /// </remarks>
        //*********************************************************************

        //*********************************************************************
        public int RemoveModule(Guid moduleId, Version moduleVersion)
        {
            try
            {
                if (m_pluginModules.Count == 0)
                    return (0);

                // Build a list of the modules with a matching identifier.

                ArrayList oPluginModuleList = new ArrayList();

                foreach (PluginModule pm in m_pluginModules)
                {
                    // Entries with a different identifier are skipped. The rest are collected
                    // first and removed afterwards, because removing from m_pluginModules while
                    // enumerating it with foreach would throw.
                    if (pm.Id != moduleId)
                        continue;

                    // Include modules with all versions if a module version
                    // isn't specified.

                    if (moduleVersion == null)
                        oPluginModuleList.Add(pm);

                    // Otherwise include only modules with matching versions.

                    else if (pm.VersionNumber == moduleVersion)
                        oPluginModuleList.Add(pm);
                }

                if (oPluginModuleList.Count == 0)
                    return (0);

                // Remove the matching modules.

                foreach (PluginModule pm in oPluginModuleList)
                {
                    // ArrayList.Remove uses Equals, which PluginModule does not override, so each
                    // call removes the exact collected instance.
                    m_pluginModules.Remove(pm);
                }

                return (oPluginModuleList.Count);
            }

            catch(Exception oException)
            {
                // Any failure is rewrapped with its message only, and the original exception type
                // is lost.
                throw (new RegisterDBModuleException(oException.Message) );
            }
        }

        //*********************************************************************
        //  Method: RemoveEarlierModules()
        //*********************************************************************
        /// <summary>
        /// Removes one or more plugin modules that have a specified identifier
        /// and an earlier version number.
        /// </summary>
        /// 
        /// <param name="moduleId">
        /// The plugin module identifier.
        /// </param>
        /// 
        /// <param name="moduleVersion">
        /// All modules with versions earlier than this version are removed.
        /// Must have a non-negative build number and revision number.
        /// </param>
        /// 
        /// <returns>
        /// The number of plugin modules removed.
        /// </returns>
        /// 
        /// <remarks>
        /// If no matching modules are found, no modules are removed and 0 is
        /// returned.
        /// </remarks>
        //*********************************************************************

        //*********************************************************************
        public int RemoveEarlierModules(Guid moduleId,
            Version moduleVersion)
        {
            try
            {
                if (m_pluginModules.Count == 0)
                    return (0);

                // Build a list of the modules to remove.

                ArrayList oPluginModuleList = new ArrayList();

                foreach (PluginModule pm in m_pluginModules)
                {
                    if (pm.Id != moduleId)
                        continue;

                    // A null moduleVersion is not rejected here. Version's < operator throws
                    // ArgumentNullException when its right operand is null, and the catch below
                    // wraps that exception.
                    if (pm.VersionNumber < moduleVersion)
                        oPluginModuleList.Add(pm);
                }

                if (oPluginModuleList.Count == 0)
                    return (0);

                // Remove the matching modules.

                foreach (PluginModule pm in oPluginModuleList)
                {
                    m_pluginModules.Remove(pm);
                }

                return (oPluginModuleList.Count);
            }

            catch(Exception oException)
            {
                throw (new RegisterDBModuleException(oException.Message) );
            }
        }

        //*********************************************************************
        //  Method: Sort
        //*********************************************************************
        /// <summary>
        /// Sorts the list using a <see cref="PluginModule.CompareTo">
        /// PluginModule.CompareTo</see> method for comparisons.
        /// </summary>
        //*********************************************************************

        //*********************************************************************
        public void Sort()
        {
            // ArrayList.Sort uses each element's IComparable.CompareTo, so the order is by name
            // and then by descending version. The sort is not stable, so identical name and
            // version pairs may swap places.
            if (m_pluginModules.Count >= 2)
                m_pluginModules.Sort();
        }

        #endregion

        #endregion

        #region Private Members

        #region Private member functions

        //*********************************************************************
        //  Method: SaveToXmlDoc()
        //*********************************************************************
        /// <summary>
        /// Saves the plugin module list to an XML document.
        /// </summary>
        ///
        /// <returns>
        /// The plugin modules list XML document.
        /// </returns>
        //*********************************************************************

        //*********************************************************************
        private XmlDocument SaveToXmlDoc()
        {
            XmlDocument oDoc = new XmlDocument();

            // Create the root element and version attribute.

            XmlElement oRoot = oDoc.CreateElement(
                "DataBatcherPluginModulesList");

            oDoc.AppendChild(oRoot);
            XmlAttribute oAttr = oDoc.CreateAttribute("Version");
            // This is the format version of the list file itself, not a module version. Load does
            // not check it.
            oAttr.Value = "1.0";
            oRoot.Attributes.Append(oAttr);

            // Create the Modules element.

            XmlElement oModules = oDoc.CreateElement("Modules");
            oRoot.AppendChild(oModules);

            // Put all plugin modules into it.

            foreach (PluginModule pm in m_pluginModules)
            {
                // Modules are written in their current list order. Call Sort first if a sorted
                // file is wanted.
                pm.Save(oDoc, oModules);
            }

            return (oDoc);
        }

        #endregion

        #region Private member variables

        private ArrayList m_pluginModules = null;  // The collection

        #endregion
        #endregion

        #region PluginModuleEnumerator class

        //*********************************************************************
        //  Class: PluginModuleEnumerator
        //
        /// <summary>
        /// Implements an enumerator that can iterate over the
        /// <see cref="PluginModuleList"/> object's
        /// plugin modules.
        /// </summary>
        //*********************************************************************

        private class PluginModuleEnumerator : IEnumerator
        {
            #region Constructors

            //*****************************************************************
            //  Constructor: PluginModuleEnumerator()
            //*****************************************************************
            /// <summary>
            /// Initializes a new instance of the PluginModuleEnumerator
            /// class.
            /// </summary>
            /// 
            /// <param name="pluginModules">
            /// The PluginModuleList enumerate.
            /// </param>
            //*****************************************************************

            //*****************************************************************
            public PluginModuleEnumerator(PluginModuleList pluginModules)
            {
                // Initialize the object.

                m_pluginModules = pluginModules;
            }

            #endregion

            #region IEnumerator interface implementation

            //*****************************************************************
            //  Method: MoveNext()
            //*****************************************************************
            /// <summary>
            /// Advances the enumerator to the next element of the collection.
            /// </summary>
            /// 
            /// <returns>
            /// true if the enumerator was successfully advanced to the next
            /// element; false if the enumerator has passed the end of the
            /// collection.
            /// </returns>
            //*****************************************************************

            //*****************************************************************
            public bool MoveNext()
            {
                // Once the position reaches the last item, MoveNext keeps returning false and does
                // not advance further.
                if (m_position < (m_pluginModules.Count - 1) )
                {
                    m_position ++;
                    return (true);
                }

                return (false);
            }

            #endregion

            #region IEnumerator interface implementation

            //*****************************************************************
            //  Method: Reset()
            //*****************************************************************
            /// <summary>
            /// Sets the enumerator to its initial position, which is before the
            /// first element in the collection.
            /// </summary>
            //*****************************************************************

            //*****************************************************************
            public void Reset()
            {
                m_position = -1;
            }

            #endregion

            #region IEnumerator interface implementation

            //*****************************************************************
            //  Method: Current
            //*****************************************************************
            /// <summary>
            /// Gets the current element in the collection.
            /// </summary>
            /// 
            /// <value>
            /// The current element in the collection.
            /// </value>
            //*****************************************************************

            //*****************************************************************
            public Object Current
            {
                get
                {
                    // Reading Current before the first MoveNext, or after the end, indexes -1 or
                    // past the end and throws ArgumentOutOfRangeException.
                    return
                        m_pluginModules.m_pluginModules[m_position];
                }
            }

            #endregion

            #region Private member variables

            private PluginModuleList m_pluginModules;
            private int m_position = -1;

            #endregion
        }
        #endregion
    }
}
