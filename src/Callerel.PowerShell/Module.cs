using System;

using Callerel.DataBatcherModuleItf;

namespace Callerel.PowerShell
{
    //******************************************************************************************************
    /// <summary>
    /// The module's identity, common to <see cref="ModuleConfig"/> and <see cref="ModuleRuntime"/>.
    /// </summary>
    internal abstract class Module : IModuleIdentity
    {

        //**********************************************************************************************************
        // PowerShellAssemblyName Constant
        //
        /// <summary>
        /// The name of the PowerShell engine assembly, which is loaded to learn whether PowerShell is
        /// there.  The simple name, so that it is found beside the module.
        /// </summary>
        protected const string PowerShellAssemblyName = "System.Management.Automation";

        //**********************************************************************************************************
        // Id Property (read-only)
        //
        /// <summary>
        /// Gets the module's unique identifier, which must stay the same across versions.
        /// </summary>
        public Guid Id
        {
            get { return new Guid("ad028936-ba89-4abd-907c-ac5ac09e54c0"); }
        }

        //**********************************************************************************************************
        // Version Property (read-only)
        //
        /// <summary>
        /// Gets the module's version.
        /// </summary>
        public Version Version
        {
            get { return new Version(1, 0, 0, 0); }
        }

        //**********************************************************************************************************
        // Name Property (read-only)
        //
        /// <summary>
        /// Gets the module's name.
        /// </summary>
        public string Name
        {
            get { return "PowerShell"; }
        }

        //**********************************************************************************************************
        // Description Property (read-only)
        //
        /// <summary>
        /// Gets the module's description.
        /// </summary>
        public string Description
        {
            get { return "Runs a PowerShell script that works on the files supplied by the previous step and chooses the files supplied to the next one."; }
        }
    }
}
