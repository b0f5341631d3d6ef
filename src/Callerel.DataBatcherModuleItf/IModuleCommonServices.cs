using System;

namespace Callerel.DataBatcherModuleItf
{
    
    /// <summary>
    /// Provides services that are avaialble both to the designer and to the engine.
    /// </summary>
    public interface IModuleCommonServices {
    
        /// <summary>
        /// Gets the engine product version, or null if it's not available.
        /// </summary>
        /// <value>
        /// The engine product version, or null if it's not available.
        /// </value>
        Version EngineProductVersion {
            // Null means the version could not be obtained, so callers must check for null before
            // comparing.
            get;
        }

        /// <summary>
        /// Gets the engine assembly version, or null if it's not available.
        /// </summary>
        /// <value>
        /// The engine assembly version, or null if it's not available.
        /// </value>
        Version EngineAssemblyVersion {
            get;
        }

        /// <summary>
        /// Gets the engine file version, or null if it's not available.
        /// </summary>
        /// <value>
        /// The engine file version, or null if it's not available.
        /// </value>
        Version EngineFileVersion {
            get;
        }

        /// <summary>
        /// Gets the ModuleItf product version, or null if it's not available.
        /// </summary>
        /// <value>
        /// The ModuleItf product version, or null if it's not available.
        /// </value>
        Version ModuleItfProductVersion {
            // The ModuleItf versions describe this contract library as loaded by the host, which
            // may differ from the one the module was built against.
            get;
        }

        /// <summary>
        /// Gets the ModuleItf assembly version, or null if it's not available.
        /// </summary>
        /// <value>
        /// The ModuleItf assembly version, or null if it's not available.
        /// </value>
        Version ModuleItfAssemblyVersion {
            get;
        }

        /// <summary>
        /// Gets the ModuleItf file version, or null if it's not available.
        /// </summary>
        /// <value>
        /// The ModuleItf file version, or null if it's not available.
        /// </value>
        Version ModuleItfFileVersion {
            get;
        }

        /// <summary>
        /// Returns the fully-qualified location in the registry where the module can store settings.
        /// This location is unique to the module and is located under a standard location for the app.
        /// </summary>
        string RegistryLocation {
            // The key is specific to this module, so values written here do not clash with those
            // of other modules.
            get;
        }

        /// <summary>
        /// Sets the value of named registry key in the module's registry location.
        /// </summary>
        /// <param name="name">
        /// The name of the key whose value it to be changed.
        /// </param>
        /// <param name="data">
        /// The new value of the value in the registry.
        /// </param>
        void SetRegistryValue(string name, string data);

        /// <summary>
        /// Retrieves the value stored in a named registry key in the module's registry location, or the specified default value.
        /// </summary>
        /// <param name="name">
        /// The name of the key whose value is to be retrieved.
        /// </param>
        /// <param name="defaultData">
        /// A default value to return if the named value does not exist in the registry.
        /// </param>
        /// <returns>
        /// The value of the named registry key if it exists, else the specified default value.
        /// </returns>
        string GetRegistryValue(string name, string defaultData);
    }
}
