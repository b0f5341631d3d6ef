using System;
using System.Drawing;
using System.IO;
using System.Reflection;
using System.Xml;
using System.Security.Permissions;
using Callerel.DataBatcherModuleItf;

namespace Callerel.RegisterDBModule
{
    //*************************************************************************
    //  Small class: PluginModule
    //
    /// <summary>
    /// Implements a single plugin module.
    /// </summary>
    /// 
    /// <remarks>
    /// Don't allow "Build" and "Revision" values to be -1 (the USTN build to
    /// which this program will be deployed doesn't support these values).
    /// </remarks>
    //*************************************************************************

    [ReflectionPermissionAttribute(SecurityAction.Demand, Unrestricted=true)]
    class PluginModule : IComparable
    {
        #region Constructors

        //*********************************************************************
        //  Constructor: PluginModule()
        //*********************************************************************
        /// <summary>
        /// For internal use only.
        /// </summary>
        //*********************************************************************

        public PluginModule()
        {
        }

        //*********************************************************************
        //  Constructor: PluginModule()
        //*********************************************************************
        /// <summary>
        /// Initializes a new instance of the PluginModule object.
        /// </summary>
        /// 
        /// <param name="id">
        /// The module identifier.
        /// </param>
        /// 
        /// <param name="version">
        /// The module version.
        /// </param>
        //*********************************************************************

        //*********************************************************************
        public PluginModule(Guid id, Version version)
        {
            // Every string field starts empty rather than null, and the setters below turn null
            // into "", so Save and the Length checks never have to deal with a null string. The
            // version is stored as passed, without the -1 check that VersionNumber applies.
            m_name = "";
            m_id = id;
            m_version = version;
            m_description = "";
            m_supportsStepConfig = false;
            m_supportsStaticConfig = false;
            m_supportsAboutBox = false;
            m_configAssemblyPath = "";
            m_configTypeName = "";
            m_runtimeAssemblyPath = "";
            m_runtimeTypeName = "";
            m_icon32 = "";
            m_icon16 = "";
        }

        #endregion

        #region Public Members

        #region Public properties

        //*********************************************************************
        //  Property: Name
        //*********************************************************************
        /// <summary>
        /// Gets or sets the module name.
        /// </summary>
        /// 
        /// <value>
        /// The module name.
        /// </value>
        //*********************************************************************

        //*********************************************************************
        public string Name
        {
            get { return m_name; }
            set
            {
                // A null name is stored as "" so CompareTo, which calls String.Compare on the
                // fields, and Save, which writes the value out as an attribute, always get a
                // string.
                if (value == null)
                    value = "";

                m_name = value;
            }
        }

        //*********************************************************************
        //  Property: Id
        //*********************************************************************
        /// <summary>
        /// Gets or sets the module identifier.
        /// </summary>
        /// 
        /// <value>
        /// The module identifier.
        /// </value>
        //*********************************************************************

        //*********************************************************************
        public Guid Id
        {
            get
            {
                return m_id;
            }

            set
            {
                m_id = value;
            }
        }

        //*********************************************************************
        //  Property: VersionNumber
        //*********************************************************************
        /// <summary>
        /// Gets or sets the module's version number.
        /// </summary>
        /// 
        /// <value>
        /// The module's version number.
        /// </value>
        /// 
        /// <remarks>
        /// <para>
        /// The version number must include a build number and a revision
        /// number - i.e. it must be a four-part version number.
        /// </para>
        ///
        /// <para>
        /// The build number and revision number must not be -1.  Don't allow
        /// values of -1 because the USTN build to which the program will be
        /// deployed doesn't support the OS build and revision values.
        /// </para>
        /// </remarks>
        //*********************************************************************

        //*********************************************************************
        public Version VersionNumber
        {
            get
            {
                return m_version;
            }

            set
            {
                if (value == null)
                    throw new ArgumentNullException("value");

                if (value.Build == -1 || value.Revision == -1)
                {
                    throw new ArgumentException("The build and revision " +
                        "numbers must not be set to -1.");
                }

                m_version = value;
            }
        }

        //*********************************************************************
        //  Property: Description
        //*********************************************************************
        /// <summary>
        /// Gets or sets the module's description.
        /// </summary>
        /// 
        /// <value>
        /// The module's description.
        /// </value>
        //*********************************************************************

        //*********************************************************************
        public string Description
        {
            get
            {
                return m_description;
            }

            set
            {
                if (value == null)
                    value = "";

                m_description = value;
            }
        }

        //*********************************************************************
        //  Property: SupportsStepConfig
        //*********************************************************************
        /// <summary>
        /// Gets or sets a flag specifying whether the module permits
        /// per-sequence-step configuration.
        /// </summary>
        /// 
        /// <value>
        /// A flag specifying whether the module permits per-sequence-step
        /// configuration.
        /// </value>
        //*********************************************************************

        //*********************************************************************
        public bool SupportsStepConfig
        {
            get
            {
                return m_supportsStepConfig;
            }

            set
            {
                m_supportsStepConfig = value;
            }
        }

        //*********************************************************************
        //  Property: SupportsStaticConfig
        //*********************************************************************
        /// <summary>
        /// Gets or sets a flag specifying whether the module permits static
        /// configuration.
        /// </summary>
        /// 
        /// <value>
        /// A flag specifying whether the module permits static configuration.
        /// </value>
        //*********************************************************************

        //*********************************************************************
        public bool SupportsStaticConfig
        {
            get
            {
                return m_supportsStaticConfig;
            }

            set
            {
                m_supportsStaticConfig = value;
            }
        }

        //*********************************************************************
        //  Property: SupportsAboutBox
        //*********************************************************************
        /// <summary>
        /// Gets or sets a flag specifying whether the module has/needs an
        /// "about" box.
        /// </summary>
        /// 
        /// <value>
        /// A flag specifying whether the module has/needs an "about" box.
        /// </value>
        //*********************************************************************

        //*********************************************************************
        public bool SupportsAboutBox
        {
            get
            {
                return m_supportsAboutBox;
            }

            set
            {
                m_supportsAboutBox = value;
            }
        }

        //*********************************************************************
        //  Property: ConfigAssemblyPath
        //*********************************************************************
        /// <summary>
        /// Gets or sets the pathname to the module's configuration assembly.
        /// </summary>
        /// 
        /// <value>
        /// The pathname to the module's configuration assembly.
        /// </value>
        /// 
        /// <remarks>
        /// The pathname might be a relative pathname (relative to the base
        /// folder).
        /// </remarks>
        //*********************************************************************

        //*********************************************************************
        public string ConfigAssemblyPath
        {
            get
            {
                return m_configAssemblyPath;
            }

            set
            {
                if (value == null)
                    value = "";

                m_configAssemblyPath = value;
            }
        }

        //*********************************************************************
        //  Property: ConfigTypeName
        //*********************************************************************
        /// <summary>
        /// Gets or sets the name of the type in the configuration assembly
        /// that implements the <see cref="Callerel.DataBatcherModuleItf.IModuleConfig"/>
        /// interface.
        /// </summary>
        /// 
        /// <value>
        /// The name of the type in the configuration assembly that implements
        /// the <see cref="Callerel.DataBatcherModuleItf.IModuleConfig"/> interface.
        /// </value>
        //*********************************************************************

        //*********************************************************************
        public string ConfigTypeName
        {
            get
            {
                return m_configTypeName;
            }

            set
            {
                if (value == null)
                    value = "";

                m_configTypeName = value;
            }
        }

        //*********************************************************************
        //  Property: RuntimeAssemblyPath
        //*********************************************************************
        /// <summary>
        /// Gets or sets the pathname to the module's runtime assembly.
        /// </summary>
        /// 
        /// <value>
        /// The pathname to the module's runtime assembly.
        /// </value>
        /// 
        /// <remarks>
        /// The pathname might be a relative pathname (relative to the base
        /// folder).
        /// </remarks>
        //*********************************************************************

        //*********************************************************************
        public string RuntimeAssemblyPath
        {
            get
            {
                return m_runtimeAssemblyPath;
            }

            set
            {
                if (value == null)
                    value = "";

                m_runtimeAssemblyPath = value;
            }
        }

        //*********************************************************************
        //  Property: RuntimeTypeName
        //*********************************************************************
        /// <summary>
        /// Gets or sets the name of the type in the runtime assembly that
        /// implements the <see cref="Callerel.DataBatcherModuleItf.IModuleRuntime"/>
        /// interface.
        /// </summary>
        /// 
        /// <value>
        /// The name of the type in the runtime assembly that implements
        /// the <see cref="Callerel.DataBatcherModuleItf.IModuleRuntime"/> interface.
        /// </value>
        //*********************************************************************

        //*********************************************************************
        public string RuntimeTypeName
        {
            get
            {
                return m_runtimeTypeName;
            }

            set
            {
                if (value == null)
                    value = "";

                m_runtimeTypeName = value;
            }
        }

        //*********************************************************************
        //  Property: Icon32
        //*********************************************************************
        /// <summary>
        /// Gets or sets the module's 32x32 icon, encoded with the
        /// <see cref="Callerel.RegisterDBModule.Helper.ConvertBitmapToString">
        /// Helper.ConvertBitmapToString</see> method.
        /// </summary>
        /// 
        /// <value>
        /// The module's 32x32 icon.
        /// </value>
        //*********************************************************************

        //*********************************************************************
        public string Icon32
        {
            get
            {
                return m_icon32;
            }

            set
            {
                if (value == null)
                    value = "";

                m_icon32 = value;
            }
        }

        //*********************************************************************
        //  Property: Icon16
        //*********************************************************************
        /// <summary>
        /// Gets or sets the module's 16x16 icon, encoded with the
        /// <see cref="Callerel.RegisterDBModule.Helper.ConvertBitmapToString">
        /// Helper.ConvertBitmapToString</see> method.
        /// </summary>
        /// 
        /// <value>
        /// The module's 16x16 icon.
        /// </value>
        //*********************************************************************

        //*********************************************************************
        public string Icon16
        {
            get
            {
                return m_icon16;
            }

            set
            {
                if (value == null)
                    value = "";

                m_icon16 = value;
            }
        }

        #endregion

        #region IComparable interface implementation

        //*********************************************************************
        //  Method: CompareTo()
        //*********************************************************************
        /// <summary>
        /// Determines the sort order of this instance compared to another
        /// object.
        /// </summary>
        /// 
        /// <param name="obj">
        /// The other object, which must be an instance of the type
        /// PluginModule.
        /// </param>
        /// 
        /// <returns>
        /// <para>
        /// Returns an integer that indicates comparison of the object with the
        /// PluginModule instance.
        /// </para>
        ///
        /// <list type="bullet">
        /// <listheader>
        /// <description>Integer</description>
        /// <description>Value</description>
        /// </listheader>
        ///
        /// <item>
        /// <description>Negative integer</description>
        /// <description>The module name is less than that of the specified
        /// object.</description>
        /// </item>
        ///
        /// <item>
        /// <description>0</description>
        /// <description>The module name and version are equal to those of the
        /// specified object.</description>
        /// </item>
        ///
        /// <item>
        /// <description>Positive</description>
        /// <description>The module name is greater than that of the specified
        /// object, or the module name identifiers are equal but the module
        /// version is less than the specified object's version.</description>
        /// </item>
        /// </list>
        /// </returns>
        /// 
        /// <exception cref="System.ArgumentException">
        /// Thrown if <i>obj</i> isn't an instance of the type
        /// <see cref="PluginModule"/>.
        /// </exception>
        //*********************************************************************

        //*********************************************************************
        public int CompareTo(Object obj)
        {
            // A null argument fails the "as" cast as well, so null throws ArgumentException here
            // instead of sorting first.
            PluginModule other = obj as PluginModule;

            if (other == null)
            {
                throw new ArgumentException("The specified object is not " +
                    "of type 'PluginModule'.", "obj");
            }

            // Names are compared case-sensitively under the current culture, so the sort order can
            // change with the machine's culture settings.
            int nCompare = String.Compare(m_name, other.m_name, false,
                System.Globalization.CultureInfo.CurrentCulture);

            if (nCompare == 0)
                nCompare = -m_version.CompareTo(other.m_version);

            return nCompare;
        }

        #endregion

        #region Public methods

        //*********************************************************************
        //  Method: Load()
        //*********************************************************************
        /// <summary>
        /// Loads a plugin module.
        /// </summary>
        /// 
        /// <param name="moduleElement">
        /// The XML element representing the plugin module.
        /// </param>
        /// 
        /// <exception cref="RegisterDBModuleException">
        /// Thrown if a plugin module couldn't be loaded because an XML problem
        /// was encountered (e.g. the configuration assembly pathname is
        /// missing).
        /// </exception>
        /// 
        /// <remarks>
        /// Don't allow "Build" and "Revision" values to be -1 (the USTN build
        /// to which this program will be deployed doesn't support these
        /// values).
        /// </remarks>
        //*********************************************************************

        //*********************************************************************
        public void Load(XmlElement moduleElement)
        {
            // Module identifier

            string sId = "";

            try
            {
                // GetAttribute returns "" for a missing attribute, and new Guid("") throws, so a
                // missing ID is reported as an invalid identifier.
                sId = moduleElement.GetAttribute("ID");
                m_id = new Guid(sId);
            }

            catch(Exception oException)
            {
                throw (new RegisterDBModuleException(
                    "Module identifier '" + sId + "' is invalid.  " +
                    oException.Message) );
            }

            // Version

            string sVersion = "";

            try
            {
                sVersion = moduleElement.GetAttribute("Version");
                // The Version constructor throws for "" or for malformed text. A two- or
                // three-part string parses without error but leaves Build or Revision at -1, which
                // the next check rejects.
                m_version = new Version(sVersion);

                if (m_version.Build == -1 || m_version.Revision == -1)
                {
                    // This exception is thrown inside the try, so the catch below wraps it again.
                    // The final message therefore reads "Module version number '...' is invalid."
                    // followed by this text.
                    throw (new RegisterDBModuleException(
                        "The Build and/or Revision parts are undefined.") );
                }
            }

            catch(Exception oException)
            {
                throw (new RegisterDBModuleException(
                    "Module version number '" + sVersion + "' is invalid.  " +
                    oException.Message) );
            }

            // Name and description

            m_name = moduleElement.GetAttribute("Name");
            // A missing Name or Description attribute becomes "", not null, and it is not rejected
            // here.
            m_description = moduleElement.GetAttribute("Description");

            // Flags

            m_supportsStepConfig =
                Helper.StringToBool(moduleElement.GetAttribute(
                "SupportsStepConfig") );

            // Each flag is read the same way, with Helper.StringToBool on the raw attribute text.
            // Save writes the flags with bool.ToString, so they come back as "True" or "False".
            m_supportsStaticConfig =
                Helper.StringToBool(moduleElement.GetAttribute(
                "SupportsStaticConfig") );

            m_supportsAboutBox =
                Helper.StringToBool(moduleElement.GetAttribute(
                "SupportsAboutBox") );

            // Assemblies and types

            m_configAssemblyPath =
                moduleElement.GetAttribute("ConfigAssembly");

            m_configTypeName = moduleElement.GetAttribute("ConfigType");

            m_runtimeAssemblyPath =
                moduleElement.GetAttribute("RuntimeAssembly");

            m_runtimeTypeName = moduleElement.GetAttribute("RuntimeType");

            // The four path and type checks run only after every attribute has been assigned. A
            // rejected element can therefore leave this object partly overwritten.
            if (m_configAssemblyPath.Length == 0)
            {
                throw (new RegisterDBModuleException(
                    "The pathname of the configuration assembly is missing.")
                    );
            }

            if (m_configTypeName.Length == 0)
            {
                throw (new RegisterDBModuleException("The name of the " +
                    "configuration type is missing.") );
            }

            if (m_runtimeAssemblyPath.Length == 0)
            {
                throw (new RegisterDBModuleException(
                    "The pathname of the runtime assembly is missing.")
                    );
            }

            if (m_runtimeTypeName.Length == 0)
            {
                throw (new RegisterDBModuleException("The name of the " +
                    "runtime type is missing.") );
            }

            // Icons

            XmlNode oIcon32Node = moduleElement.SelectSingleNode("Icon32");

            // A missing or non-element Icon32 child leaves the icon empty. Load does not treat
            // that as an error, because icons are optional.
            if (oIcon32Node as XmlElement != null)
                m_icon32 = ((XmlElement)oIcon32Node).InnerText;
            else
                m_icon32 = "";

            XmlNode oIcon16Node = moduleElement.SelectSingleNode("Icon16");

            if (oIcon16Node as XmlElement != null)
                m_icon16 = ((XmlElement)oIcon16Node).InnerText;
            else
                m_icon16 = "";
        }

        //*********************************************************************
        //  Method: Save()
        //*********************************************************************
        /// <summary>
        /// Saves the plugin module.
        /// </summary>
        /// 
        /// <param name="doc">
        /// The XML document containing the plugin module's element.
        /// </param>
        /// 
        /// <param name="modules">
        /// The XML element representing the plugin modules list.
        /// </param>
        //*********************************************************************

        //*********************************************************************
        public void Save(XmlDocument doc, XmlElement modules)
        {
            // The element is attached to the list before it is filled in, so an exception part-way
            // through leaves a partial Module element in the document.
            XmlElement oModule = doc.CreateElement("Module");
            modules.AppendChild(oModule);

            // Name and ID

            XmlAttribute oAttr = doc.CreateAttribute("Name");
            oAttr.Value = m_name;
            oModule.Attributes.Append(oAttr);

            oAttr = doc.CreateAttribute("ID");
            oAttr.Value = m_id.ToString();
            oModule.Attributes.Append(oAttr);

            // Version

            oAttr = doc.CreateAttribute("Version");
            // ToString(4) always writes all four parts. This matches Load, which rejects versions
            // whose Build or Revision is -1. ToString(4) would throw if either part were -1, for
            // example on a version set through the constructor.
            oAttr.Value = m_version.ToString(4);
            oModule.Attributes.Append(oAttr);

            oAttr = doc.CreateAttribute("Description");
            oAttr.Value = m_description;
            oModule.Attributes.Append(oAttr);

            oAttr = doc.CreateAttribute("SupportsStepConfig");
            oAttr.Value = m_supportsStepConfig.ToString();
            oModule.Attributes.Append(oAttr);

            oAttr = doc.CreateAttribute("SupportsStaticConfig");
            oAttr.Value = m_supportsStaticConfig.ToString();
            oModule.Attributes.Append(oAttr);

            oAttr = doc.CreateAttribute("SupportsAboutBox");
            oAttr.Value = m_supportsAboutBox.ToString();
            oModule.Attributes.Append(oAttr);

            oAttr = doc.CreateAttribute("ConfigAssembly");
            oAttr.Value = m_configAssemblyPath;
            oModule.Attributes.Append(oAttr);

            oAttr = doc.CreateAttribute("ConfigType");
            oAttr.Value = m_configTypeName;
            oModule.Attributes.Append(oAttr);

            oAttr = doc.CreateAttribute("RuntimeAssembly");
            oAttr.Value = m_runtimeAssemblyPath;
            oModule.Attributes.Append(oAttr);

            oAttr = doc.CreateAttribute("RuntimeType");
            oAttr.Value = m_runtimeTypeName;
            oModule.Attributes.Append(oAttr);

            // Icons

            XmlElement oIcon32 = doc.CreateElement("Icon32");
            // The icons are written as child elements rather than attributes, which matches how
            // Load reads them with SelectSingleNode.
            oModule.AppendChild(oIcon32);
            oIcon32.InnerText = m_icon32;

            XmlElement oIcon16 = doc.CreateElement("Icon16");
            oModule.AppendChild(oIcon16);
            oIcon16.InnerText = m_icon16;
        }

        //*********************************************************************
        //  Method: Load()
        //*********************************************************************
        /// <summary>
        /// Loads a plugin module, using the module's assemblies and types to
        /// initialize a <see cref="PluginModule"/> object.
        /// </summary>
        /// 
        /// <param name="configPathname">
        /// The pathname to the plugin module's configuration assembly.  It
        /// might be relative to <i>baseFolderPath</i>.
        /// </param>
        /// 
        /// <param name="configTypeName">
        /// The name of the configuration type in the assembly specified by
        /// <i>configPathname</i>.
        /// </param>
        /// 
        /// <param name="runtimePathname">
        /// The pathname to the plugin module's runtime assembly.  It might be
        /// relative to <i>baseFolderPath</i>.
        /// </param>
        /// 
        /// <param name="runtimeTypeName">
        /// The name of the runtime type in the assembly specified by
        /// <i>runtimePathname</i>.
        /// </param>
        /// 
        /// <param name="baseFolderPath">
        /// The pathname to the Add-Ins base folder.  Used to expand relative
        /// pathnames.
        /// </param>
        /// 
        /// <returns>
        /// The plugin module.
        /// </returns>
        /// 
        /// <exception cref="RegisterDBModuleException">
        /// Thrown if a valid <see cref="PluginModule"/> object couldn't be
        /// initialized.
        /// </exception>
        //*********************************************************************

        //*********************************************************************
        public static PluginModule Load(string configPathname,
            string configTypeName, string runtimePathname,
            string runtimeTypeName, string baseFolderPath)
        {
            // Validate the parameters.

            if (configPathname == null || configPathname.Length == 0)
            {
                // All four inputs are checked before any file access, so a missing argument is
                // reported before a bad path is.
                throw (new RegisterDBModuleException("The configuration " +
                    "pathname hasn't been specified.") );
            }

            if (configTypeName == null || configTypeName.Length == 0)
            {
                throw (new RegisterDBModuleException("The configuration " +
                    "type name hasn't been specified.") );
            }

            if (runtimePathname == null || runtimePathname.Length == 0)
            {
                throw (new RegisterDBModuleException("The runtime " +
                    "pathname hasn't been specified.") );
            }

            if (runtimeTypeName == null || runtimeTypeName.Length == 0)
            {
                throw (new RegisterDBModuleException("The runtime " +
                    "type name hasn't been specified.") );
            }

            // Normalize the configuration assembly pathname.

            if (configPathname.StartsWith(@"\\"))
            {
                // A path that starts with \\ is rejected before it is expanded. A relative path
                // that expands to a UNC path is not checked again here.
                throw (new RegisterDBModuleException("The pathname to a " +
                    "plugin module's assembly mustn't be a UNC pathname.") );
            }

            try
            {
                // A relative path is resolved against baseFolderPath, and the full, rooted path is
                // what ends up stored in the module. For example, "Mods\A.dll" with base
                // "C:\AddIns" becomes "C:\AddIns\Mods\A.dll".
                if (!Path.IsPathRooted(configPathname))
                {
                    configPathname = Path.GetFullPath(Path.Combine(
                        baseFolderPath, configPathname));
                }
            }

            catch(Exception oException)
            {
                throw (new RegisterDBModuleException(
                    "The configuration assembly pathname is invalid.  " +
                    oException.Message) );
            }

            if (! File.Exists(configPathname) )
            {
                throw (new RegisterDBModuleException(String.Format(
                    System.Globalization.CultureInfo.InvariantCulture,
                    "File '{0}' doesn't exist.", configPathname) ) );
            }

            // Normalize the runtime assembly pathname.

            if (runtimePathname.StartsWith(@"\\"))
            {
                throw (new RegisterDBModuleException("The pathname to a " +
                    "plugin module's assembly mustn't be a UNC pathname.") );
            }

            try
            {
                if (!Path.IsPathRooted(runtimePathname))
                {
                    runtimePathname = Path.GetFullPath(Path.Combine(
                        baseFolderPath, runtimePathname));
                }
            }

            catch(Exception oException)
            {
                throw (new RegisterDBModuleException(
                    "The runtime assembly pathname is invalid.  " +
                    oException.Message) );
            }

            if (! File.Exists(runtimePathname) )
            {
                throw (new RegisterDBModuleException(String.Format(
                    System.Globalization.CultureInfo.InvariantCulture,
                        "File '{0}' doesn't exist.", runtimePathname) ) );
            }

            // Load the configuration assembly.

            Assembly oConfigAssembly = null;

            try
            {
                // LoadFrom loads the assembly into the current domain, and it cannot be unloaded
                // later. Only the instances are disposed in the finally block below.
                oConfigAssembly = Assembly.LoadFrom(configPathname);
            }

            catch(Exception oException)
            {
                throw (new RegisterDBModuleException("Failed to " +
                    "load the configuration assembly.  " +
                    oException.Message) );
            }

            // Create an instance of the configuration type.

            object oConfigObject = null;

            try
            {
                // CreateInstance returns null when no type with this name exists. The exception
                // thrown for that case is caught just below and wrapped with the type name.
                oConfigObject = oConfigAssembly.CreateInstance(configTypeName);

                if (oConfigObject == null)
                {
                    throw (new RegisterDBModuleException("The type " +
                        "doesn't exist in the configuration assembly.") );
                }
            }

            catch(Exception oException)
            {
                throw (new RegisterDBModuleException(
                    String.Format(
                    System.Globalization.CultureInfo.InvariantCulture,
                    "Failed to create an instance of type '{0}'.  {1}",
                    configTypeName, oException.Message) ) );
            }

            // Cast the configuration type object to an IModuleConfig object.

            IModuleConfig oModuleConfig = null;

            try
            {
                // The cast throws InvalidCastException when the type does not implement the
                // interface. It is caught and reported by interface name.
                oModuleConfig = (IModuleConfig)oConfigObject;
            }

            catch
            {
                throw (new RegisterDBModuleException(String.Format(
                    System.Globalization.CultureInfo.InvariantCulture,
                    "The configuration type doesn't implement interface " +
                    "'{0}'.", typeof(IModuleConfig).ToString() ) ) );
            }

            // Everything from here on runs inside try/finally, so the config instance is disposed
            // on every exit path, along with the runtime instance once one exists. The config
            // instance created before this point is covered only because the finally checks for
            // null.
            IModuleRuntime oModuleRuntime = null;

            try
            {
                // Load the runtime assembly.

                Assembly oRuntimeAssembly = null;

                try
                {
                    oRuntimeAssembly = Assembly.LoadFrom(runtimePathname);
                }

                catch (Exception oException)
                {
                    throw (new RegisterDBModuleException("Failed to " +
                        "load the runtime assembly.  " + oException.Message));
                }

                // Create an instance of the runtime type.

                object oRuntimeObject = null;

                try
                {
                    oRuntimeObject = oRuntimeAssembly.CreateInstance(runtimeTypeName);

                    if (oRuntimeObject == null)
                    {
                        throw (new RegisterDBModuleException("The type " +
                            "doesn't exist in the runtime assembly."));
                    }
                }

                catch (Exception oException)
                {
                    throw (new RegisterDBModuleException(
                        String.Format(
                        System.Globalization.CultureInfo.InvariantCulture,
                        "Failed to create an instance of type '{0}'.  {1}",
                        runtimeTypeName, oException.Message)));
                }

                try
                {
                    oModuleRuntime = (IModuleRuntime)oRuntimeObject;
                }

                catch
                {
                    throw (new RegisterDBModuleException(String.Format(
                        System.Globalization.CultureInfo.InvariantCulture,
                        "The runtime type doesn't implement interface " +
                        "'{0}'.", typeof(IModuleRuntime).ToString())));
                }

                // Make sure config and runtime module implementations specify
                // all needed module info and the same identification info.

                IModuleIdentity oConfigModuleIdentity = oModuleConfig;

                // Both sides must supply a name, a description and a full four-part version before
                // they are compared with each other, so a mismatch error never hides a missing
                // value.
                if (oConfigModuleIdentity.Name == null ||
                    oConfigModuleIdentity.Name.Length == 0)
                {
                    throw (new RegisterDBModuleException("The " +
                        "configuration type doesn't specify a name for the " +
                        "plugin module."));
                }

                if (oConfigModuleIdentity.Description == null ||
                    oConfigModuleIdentity.Description.Length == 0)
                {
                    throw (new RegisterDBModuleException(
                        "The configuration type doesn't specify a " +
                        "description for the plugin module.") );
                }

                if (oConfigModuleIdentity.Version == null)
                {
                    throw (new RegisterDBModuleException(
                        "The configuration type doesn't specify a version " +
                        "number for the plugin module.") );
                }

                // The version must have all four parts, because Save writes Version.ToString(4),
                // which would fail on a -1 part.
                if (oConfigModuleIdentity.Version.Build == -1 ||
                    oConfigModuleIdentity.Version.Revision == -1)
                {
                    throw (new RegisterDBModuleException(
                        "The configuration type doesn't specify a full, " +
                        "four-part version number for the plugin module.") );
                }

                IModuleIdentity oRuntimeModuleIdentity = oModuleRuntime;

                if (oRuntimeModuleIdentity.Name == null ||
                    oRuntimeModuleIdentity.Name.Length == 0)
                {
                    throw (new RegisterDBModuleException(
                        "The runtime type doesn't specify a name for the " +
                        "plugin module."));
                }

                if (oRuntimeModuleIdentity.Description == null ||
                    oRuntimeModuleIdentity.Description.Length == 0)
                {
                    throw (new RegisterDBModuleException(
                        "The runtime type doesn't specify a description for " +
                        "the plugin module.") );
                }

                if (oRuntimeModuleIdentity.Version == null)
                {
                    throw (new RegisterDBModuleException(
                        "The runtime type doesn't specify a version number " +
                        "for the plugin module.") );
                }

                if (oRuntimeModuleIdentity.Version.Build == -1 ||
                    oRuntimeModuleIdentity.Version.Revision == -1)
                {
                    throw (new RegisterDBModuleException(
                        "The runtime type doesn't specify a full, four-part " +
                        "version number for the plugin module.") );
                }

                // The identifier, name, description and version must be identical in both
                // assemblies. The strings are compared by exact, case-sensitive ordinal equality.
                if (oConfigModuleIdentity.Id != oRuntimeModuleIdentity.Id)
                {
                    throw (new RegisterDBModuleException(
                        "The configuration type and runtime type have " +
                        "different module identifiers.") );
                }

                if (oConfigModuleIdentity.Name !=
                    oRuntimeModuleIdentity.Name)
                {
                    throw (new RegisterDBModuleException(
                        "The configuration type and runtime type have " +
                        "different names.") );
                }

                if (oConfigModuleIdentity.Description !=
                    oRuntimeModuleIdentity.Description)
                {
                    throw (new RegisterDBModuleException(
                        "The configuration type and runtime type have " +
                        "different descriptions.") );
                }

                // The Version != operator compares by value, so the version objects need not be
                // the same instance.
                if (oConfigModuleIdentity.Version !=
                    oRuntimeModuleIdentity.Version)
                {
                    throw (new RegisterDBModuleException("The " +
                        "configuration type and runtime type have " +
                        "different versions.") );
                }

                // If there's a 32x32 icon, initialize the 32x32 icon string.

                string sIcon32 = null;

                // Both icons are taken only from the configuration assembly. The runtime type is
                // never asked for one.
                string sResourceName32 = oModuleConfig.Icon32ResourceName;

                if (sResourceName32 != null && sResourceName32.Length > 0)
                {
                    // Get the icon bitmap stream from the configuration
                    // assembly.

                    Stream oStream = null;

                    try
                    {
                        // GetManifestResourceStream returns null for a resource name that does not
                        // exist. In that case the icon is silently left empty, with no error.
                        oStream = oConfigAssembly.GetManifestResourceStream(
                            sResourceName32);
                    }

                    catch(Exception oException)
                    {
                        throw (new RegisterDBModuleException("Failed to " +
                            "read the 32x32 icon's manifest resource " +
                            "from the configuration assembly.  " +
                            oException.Message) );
                    }

                    if (oStream != null)
                    {
                        // Convert the bitmap to a base-64 string.

                        Bitmap oBitmap = null;

                        try
                        {
                            oBitmap = new Bitmap(oStream);
                        }

                        catch
                        {
                            oStream.Close();

                            throw (new RegisterDBModuleException(
                                String.Format(
                                System.Globalization.CultureInfo.
                                InvariantCulture,
                                "The configuration assembly's manifest " +
                                "resource '{0}' doesn't contain a bitmap.",
                                sResourceName32) ) );
                        }

                        if (oBitmap != null)
                        {
                            // The bitmap must be exactly 32x32. Any other size is rejected rather
                            // than scaled.
                            if (oBitmap.Width != 32 || oBitmap.Height != 32)
                            {
                                oBitmap.Dispose();
                                oStream.Close();

                                throw (new RegisterDBModuleException(
                                    String.Format(
                                    System.Globalization.CultureInfo.
                                    InvariantCulture,
                                    "The configuration assembly's manifest " +
                                    "resource '{0}' doesn't contain a 32x32 " +
                                    "bitmap.", sResourceName32) ) );
                            }

                            sIcon32 = Helper.ConvertBitmapToString(oBitmap);

                            // A null result from Helper.ConvertBitmapToString is treated as an
                            // encoding failure.
                            if (sIcon32 == null)
                            {
                                oBitmap.Dispose();
                                oStream.Close();

                                throw (new RegisterDBModuleException("Failed " +
                                    "to base64-encode the configuration " +
                                    "assembly's 32x32 icon.") );
                            }

                            oBitmap.Dispose();
                        }

                        oStream.Close();
                    }
                }

                // If there's a 16x16 icon, initialize the 16x16 icon string.

                string sIcon16 = null;

                // This follows the same steps as the 32x32 icon, but requires an exact 16x16 size.
                string sResourceName16 = oModuleConfig.Icon16ResourceName;

                if (sResourceName16 != null && sResourceName16.Length > 0)
                {
                    // Get the icon bitmap stream from the configuration
                    // assembly.

                    Stream oStream = null;

                    try
                    {
                        oStream = oConfigAssembly.GetManifestResourceStream(
                            sResourceName16);
                    }

                    catch(Exception oException)
                    {
                        throw (new RegisterDBModuleException("Failed to " +
                            "read the 16x16 icon's manifest resource " +
                            "from the configuration assembly.  " +
                            oException.Message) );
                    }

                    if (oStream != null)
                    {
                        // Convert the bitmap to a base-64 string.

                        Bitmap oBitmap = null;

                        try
                        {
                            oBitmap = new Bitmap(oStream);
                        }

                        catch
                        {
                            oStream.Close();

                            throw (new RegisterDBModuleException(
                                String.Format(
                                System.Globalization.CultureInfo.
                                InvariantCulture,
                                "The configuration assembly's manifest " +
                                "resource '{0}' doesn't contain a bitmap.",
                                sResourceName16) ) );
                        }

                        if (oBitmap != null)
                        {
                            if (oBitmap.Width != 16 || oBitmap.Height != 16)
                            {
                                oBitmap.Dispose();
                                oStream.Close();

                                throw (new RegisterDBModuleException(
                                    String.Format(
                                    System.Globalization.CultureInfo.
                                    InvariantCulture,
                                    "The configuration assembly's manifest " +
                                    "resource '{0}' doesn't contain a 16x16 " +
                                    "bitmap.", sResourceName16) ) );
                            }

                            sIcon16 = Helper.ConvertBitmapToString(oBitmap);

                            if (sIcon16 == null)
                            {
                                oBitmap.Dispose();
                                oStream.Close();

                                throw (new RegisterDBModuleException("Failed " +
                                    "to base64-encode the configuration " +
                                    "assembly's 16x16 icon.") );
                            }

                            oBitmap.Dispose();
                        }

                        oStream.Close();
                    }
                }

                // Initialize the PluginModule object.

                PluginModule oPluginModule = new PluginModule();
                // The stored fields are taken from the configuration type only. This is valid
                // because the runtime type was just shown to report the same identifier, name,
                // description and version.
                oPluginModule.m_name = oModuleConfig.Name;
                oPluginModule.m_id = oModuleConfig.Id;
                oPluginModule.m_version = oModuleConfig.Version;
                oPluginModule.m_description = oModuleConfig.Description;
                oPluginModule.m_supportsStepConfig =
                    oModuleConfig.SupportsStepConfiguration;
                oPluginModule.m_supportsStaticConfig =
                    oModuleConfig.SupportsStaticConfiguration;
                oPluginModule.m_supportsAboutBox = oModuleConfig.SupportsAboutBox;
                // The expanded, absolute paths are stored, not the caller's relative ones.
                oPluginModule.m_configAssemblyPath = configPathname;
                oPluginModule.m_configTypeName = configTypeName;
                oPluginModule.m_runtimeAssemblyPath = runtimePathname;
                oPluginModule.m_runtimeTypeName = runtimeTypeName;
                // An icon with no resource name, or whose resource was not found, is stored as ""
                // and not null.
                oPluginModule.m_icon32 = (sIcon32 == null) ? "" : sIcon32;
                oPluginModule.m_icon16 = (sIcon16 == null) ? "" : sIcon16;

                return (oPluginModule);
            }

            finally
            {
                // Both instances are disposed even on success. The returned PluginModule holds
                // only copied values.
                if (oModuleConfig != null) oModuleConfig.Dispose();
                if (oModuleRuntime != null) oModuleRuntime.Dispose();
            }
        }

        #endregion

        #endregion

        #region Private Members

        #region Private member variables

        private string m_name;                 // Name
        private Guid m_id;                     // Identifier
        private Version m_version;             // Version
        private string m_description;          // Description
        private bool m_supportsStepConfig;     // Supports step configuration
        private bool m_supportsStaticConfig;   // Supports static configuration
        private bool m_supportsAboutBox;       // Supports about box
        private string m_configAssemblyPath;   // Path to configuration assy.
        private string m_configTypeName;       // Config. type name in assy.
        private string m_runtimeAssemblyPath;  // Path to runtime assembly
        private string m_runtimeTypeName;      // Type name in the assy.
        /// <summary>
        /// These hold the Helper.ConvertBitmapToString encoding, and "" means the module has no
        /// icon.
        /// </summary>
        private string m_icon32;               // 32x32 icon, base-64-encoded
        private string m_icon16;               // 16x16 icon, base-64-encoded

        #endregion
        #endregion
    }
}
