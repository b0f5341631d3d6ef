using System;
using System.Management.Automation;
using System.Management.Automation.Runspaces;
using System.Reflection;
using System.Windows.Forms;

using Callerel.DataBatcherModuleItf;

namespace Callerel.PowerShell
{
    //******************************************************************************************************
    /// <summary>
    /// Represents the definition of the module within the module assembly.  Must
    /// implement the <see cref="IModuleConfig"/> interface.
    /// </summary>
    [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Maintainability", "CA1506:AvoidExcessiveClassCoupling")] // Just implementing standard interface.
    internal class ModuleConfig : Module, IModuleConfig
    {

        //**********************************************************************************************************
        // ModuleConfig Constructor (2)
        //
        /// <summary>
        /// Initializes a new instance of the <see cref="ModuleConfig" /> class.
        /// </summary>
        public ModuleConfig()
        {
        }

        //**********************************************************************************************************
        // SupportsStepConfiguration Property (read-only)
        //
        /// <summary>
        /// Gets a value that indicates whether or not this module has a configuration
        /// dialog that the user can use to edit individual step configurations.
        /// </summary>
        /// <value>
        /// <para>
        /// True if this module has a configuration dialog to edit individual step configurations;
        /// otherwise, false.
        /// </para>
        /// </value>
        public bool SupportsStepConfiguration
        {
            get { return true; }
        }

        //**********************************************************************************************************
        // SupportsStaticConfiguration Property (read-only)
        //
        /// <summary>
        /// Gets a value that indicates whether or not this module has a configuration
        /// dialog that the user can use to edit global module configurations.
        /// </summary>
        /// <value>
        /// <para>
        /// True if this module has a configuration dialog to edit global module configurations;
        /// otherwise, false.
        /// </para>
        /// </value>
        public bool SupportsStaticConfiguration
        {
            get { return false; }
        }

        //**********************************************************************************************************
        // SupportsAboutBox Property (read-only)
        //
        /// <summary>
        /// Gets a value that indicates whether or not this module has an About box.
        /// </summary>
        /// <value>
        /// <para>
        /// True if the module has an About box; otherwise, false.
        /// </para>
        /// </value>
        public bool SupportsAboutBox
        {
            get { return true; }
        }

        //**********************************************************************************************************
        // Icon32ResourceName Property (read-only)
        //
        /// <summary>
        /// Gets the fully-qualified name of the 32x32 icon resource in the module assembly.
        /// </summary>
        /// <value>
        /// <para>
        /// The fully-qualified name of the 32x32 icon resource in the module assembly.
        /// </para>
        /// </value>
        /// <remarks>
        /// If no 32x32 icon is to be used, return null.
        /// </remarks>
        public string Icon32ResourceName
        {
            get { return "Callerel.PowerShell.PowerShell_Icon32.gif"; }
        }

        //**********************************************************************************************************
        // Icon16ResourceName Property (read-only)
        //
        /// <summary>
        /// Gets the fully-qualified name of the 16x16 icon resource in the module assembly.
        /// </summary>
        /// <value>
        /// <para>
        /// The fully-qualified name of the 16x16 icon resource in the module assembly.
        /// </para>
        /// </value>
        /// <remarks>
        /// If no 16x16 icon is to be used, return null.
        /// </remarks>
        public string Icon16ResourceName
        {
            get { return "Callerel.PowerShell.PowerShell_Icon16.gif"; }
        }

        //**********************************************************************************************************
        // ShowStepConfiguration Method
        //
        /// <summary>
        /// Shows the (modal) configuration dialog that allows the user to edit the configuration
        /// settings for an individual step.
        /// </summary>
        /// <param name="configXml">
        /// <para>
        /// On entry, contains the existing (current) XML configuration string for the module for
        /// the specified step.  May contain an empty string if none has been defined.
        /// </para>
        /// </param>
        /// <param name="stepName">
        /// <para>
        /// The name of the step that the configuration applies to.
        /// </para>
        /// </param>
        /// <param name="stepNumber">
        /// <para>
        /// The ordinal number of the step (starting at 1)
        /// that the configuration applies to.
        /// </para>
        /// </param>
        /// <param name="services">
        /// <para>
        /// An instance of an object that implements the <see cref="IModuleConfigServices"/>
        /// interface.  Use it to call services back in the host application.
        /// </para>
        /// </param>
        /// <returns>
        /// <para>
        /// A string that contains the edited XML module step configuration, or null if the user
        /// canceled the dialog.  If an empty string is returned, then the step will not be
        /// changed.
        /// </para>
        /// </returns>
        public string ShowStepConfiguration(string configXml, string stepName, int stepNumber, IModuleConfigServices services)
        {
            ConfigDlg dlg = null;

            try
            {
                //----- Create, initialize, and execute the configuration dialog. -----

                dlg = new ConfigDlg();
                dlg.SetData(configXml, stepName, stepNumber, services, this);
                DialogResult dlgResult = dlg.ShowDialog();
                // Any result other than OK, including closing the window, means cancel. The host
                // expects null for that.
                if (dlgResult != DialogResult.OK)
                    return null;

                //----- Return the edited configuration. -----

                string configXmlOut;
                // GetData is read before the finally disposes the dialog.
                dlg.GetData(out configXmlOut);

                return configXmlOut;
            }
            finally
            {
                // Free the dialog's resources.

                if (dlg != null)
                    dlg.Dispose();
            }
        }

        //**********************************************************************************************************
        // FindInStepConfiguration Method
        //
        /// <summary>
        /// Determines whether or not the specified step configuration contains the specified search
        /// text.
        /// </summary>
        /// <param name="searchText">
        /// <para>
        /// The text to search for.  Case-insensitive.
        /// </para>
        /// </param>
        /// <param name="configXml">
        /// <para>
        /// On entry, contains the existing (current) XML configuration string for the module for
        /// the step.  May contain an empty string if none has been defined.
        /// </para>
        /// </param>
        /// <param name="services">
        /// <para>
        /// An instance of an object that implements the
        /// <see cref="IModuleConfigServices"/> interface.  Use it
        /// to call services back in the host application.
        /// </para>
        /// </param>
        /// <returns>
        /// <para>
        /// True if the configuration contains the specified text; otherwise, false.
        /// </para>
        /// </returns>
        public bool FindInStepConfiguration(string searchText, string configXml,
            IModuleConfigServices services)
        {
            try
            {
                // Null or empty search text never matches.
                if ((searchText == null) || (searchText.Length == 0))
                    return false;

                var config = new StepConfigSettings();
                config.Load(configXml);

                return config.Find(searchText);
            }
            catch
            {
                // Configuration that cannot be parsed is reported as "not found" rather than
                // raising an error into the host's search.
                return false;
            }
        }

        //**********************************************************************************************************
        // ShowStaticConfiguration Method
        //
        /// <summary>
        /// Shows the (modal) configuration dialog that allows the user to edit the global
        /// module configuration.
        /// </summary>
        /// <param name="services">
        /// <para>
        /// An instance of an object that implements the <see cref="IModuleConfigServices"/>
        /// interface.  Use it to call services back in the host application.
        /// </para>
        /// </param>
        public void ShowStaticConfiguration(IModuleConfigServices services)
        {
            // Unreachable through the host while SupportsStaticConfiguration returns false.
            MessageBox.Show("PowerShell static config");
        }

        //**********************************************************************************************************
        // ShowAboutBox Method
        //
        /// <summary>
        /// Shows the (modal) About dialog.
        /// </summary>
        /// <param name="services">
        /// <para>
        /// An instance of an object that implements the <see cref="IModuleConfigServices"/>
        /// interface.  Use it to call services back in the host application.
        /// </para>
        /// </param>
        public void ShowAboutBox(IModuleConfigServices services)
        {
            AboutDlg dlg = null;

            try
            {
                dlg = new AboutDlg();

                // Specify the version to be displayed.  It is the own module's version.

                dlg.SetData(Version);

                // Show the About box.

                dlg.ShowDialog();
            }
            finally
            {
                // Free the dialog's resources.

                if (dlg != null)
                    dlg.Dispose();
            }
        }

        //**********************************************************************************************************
        // Dispose Method
        //
        /// <inheritdoc cref="IDisposable.Dispose()"/>
        public void Dispose()
        {
            //----- Release resources. -----
        }
    }

    //******************************************************************************************************
    /// <summary>
    /// Represents the at-runtime behavior of the module.  Must implement the <see cref="IModuleRuntime"/> interface.
    /// </summary>
    [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Maintainability", "CA1506:AvoidExcessiveClassCoupling")] // Just implementing standard interface.
    internal class ModuleRuntime : Module, IModuleRuntime
    {

        //**********************************************************************************************************
        // ModuleRuntime Default Constructor
        //
        /// <summary>
        /// Initializes a new instance of the <see cref="ModuleRuntime" /> class.
        /// </summary>
        public ModuleRuntime()
        {
        }

        //**********************************************************************************************************
        // ExecuteStep Method
        //
        /// <inheritdoc cref="IModuleRuntime.ExecuteStep"/>
        public FileSet ExecuteStep(string configXml, FileSet incomingFileSet, IModuleRuntimeServices services)
        {
            // An empty configuration means the step does nothing. The incoming files pass through
            // unchanged.
            if (configXml.Length == 0)
            {
                services.LogMessage("Outgoing FileSet = incoming FileSet.");
                return incomingFileSet;
            }

            //---------------------------------------------------------------------------
            // Load the step configuration into an object that makes it easy to use.
            //---------------------------------------------------------------------------

            var config = new StepConfigSettings();

            try
            {
                config.Load(configXml);
            }
            catch (Exception ex)
            {
                services.LogErrorMessage("The configuration XML is invalid.  "
                    + ex.Message);

                // If errors are to be treated as fatal, tell the engine to stop the job.

                if (services.TreatErrorsAsFatal)
                {
                    services.TerminateJob();
                    // Null together with TerminateJob tells the engine to stop. Otherwise an
                    // invalid configuration is logged and the files pass through.
                    return null;
                }

                services.LogMessage("Outgoing FileSet = incoming FileSet.");
                return incomingFileSet;
            }

            // A cancelled job yields null instead of a FileSet.
            if (services.IsCancelled)
                return null;

            //---------------------------------------------------------------------------
            // Execute the PowerShell script (in its own script environment).
            //---------------------------------------------------------------------------

            // There MUST be a script. No need to do any work if there isn't one.

            string scriptText = config.ScriptText.Trim();
            // Trim() makes a whitespace-only script count as no script, which meets
            // ExecutePowerShellScript's requirement of at least one significant character.
            if (scriptText.Length == 0)
            {
                services.LogMessage("There is no PowerShell script to execute.");
                services.LogMessage("Outgoing FileSet = incoming FileSet.");
                return incomingFileSet;
            }

            // Make sure that the System.Management.Automation assembly exists.
            // If it doesn't, then Windows PowerShell 1.0 isn't installed.

            try
            {
                // This probes for the PowerShell assembly before any runspace type is touched, so
                // a missing install produces a readable log message.
                Assembly.Load(PowerShellAssemblyName);
            }
            catch (Exception ex)
            {
                services.LogErrorMessage("Windows PowerShell 1.0 isn't installed, so the PowerShell script cannot be executed.  Please install the free Windows PowerShell update from Microsoft, and re-try."
                    + Environment.NewLine + Environment.NewLine
                    + "Error when loading the System.Management.Automation assembly = " + ex.Message);

                if (services.TreatErrorsAsFatal)
                    services.TerminateJob();

                // Without PowerShell the step returns null whether or not errors are fatal.
                return null;
            }

            // Execute the PowerShell script!

            return ExecutePowerShellScript(scriptText, incomingFileSet, services);
        }

        //**********************************************************************************************************
        // ExecutePowerShellScript Method
        //
        /// <summary>
        /// Executes a PowerShell script in its own script environment.
        /// </summary>
        /// <param name="scriptText">
        /// <para>
        /// The PowerShell script text.  Must have at least one significant character in it, not
        /// counting whitespace.
        /// </para>
        /// </param>
        /// <param name="incomingFileSet">
        /// <para>
        /// Contains the files and folders that the engine is passing to this module to work on.
        /// </para>
        /// </param>
        /// <param name="services">
        /// <para>
        /// An instance of an object that implements the
        /// <see cref="IModuleRuntimeServices"/> interface.  Use it
        /// to call services back in the host application.
        /// </para>
        /// </param>
        /// <returns>
        /// <para>
        /// A <see cref="FileSet"/> object that contains the resulting files and folders.
        /// </para>
        /// </returns>
        private FileSet ExecutePowerShellScript(string scriptText, FileSet incomingFileSet,
            IModuleRuntimeServices services)
        {
            //----- Constants -----

            const string IncomingFileSetVarName = "DbIncomingFileSet";
            // These names are the variables the user's script sees (as $DbIncomingFileSet and so
            // on). Renaming any of them breaks saved scripts that use it. PowerShell variable
            // names are case-insensitive, so the mixed case in "OutGoing" does not matter to
            // scripts.
            const string OutgoingFileSetVarName = "DbOutGoingFileSet";
            const string WorkFolderPathnameVarName = "DbWorkFolderPathname";
            const string TreatErrorsAsFatalVarName = "DbTreatErrorsAsFatal";
            const string TreatWarningsAsFatalVarName = "DbTreatWarningsAsFatal";
            const string ModuleRuntimeVarName = "DbRuntimeServices";

            //----- Execution -----

            // Note: Anything that gets allocated must be closed or disposed of.

            services.StartLogActivity("PowerShell script");

            // Prepare the output FileSet.

            var outgoingFileSet = new FileSet();

            Runspace runspace = null;
            Pipeline pipeline = null;
            bool runspaceIsOpen = false;

            try
            {
                // Create a runspace.

                runspace = RunspaceFactory.CreateRunspace();
                // Open() can throw. runspaceIsOpen is set only after it succeeds, so the finally
                // knows whether Close() or Dispose() is required.
                runspace.Open();
                runspaceIsOpen = true;

                // Define some variables that can be accessed from within the script.

                runspace.SessionStateProxy.SetVariable(IncomingFileSetVarName,
                    incomingFileSet);
                // The script adds its results to this empty FileSet. Whatever it has collected is
                // the step's output, even when the run fails partway.
                runspace.SessionStateProxy.SetVariable(OutgoingFileSetVarName,
                    outgoingFileSet);
                runspace.SessionStateProxy.SetVariable(WorkFolderPathnameVarName,
                    services.WorkFolderPathname);
                runspace.SessionStateProxy.SetVariable(TreatErrorsAsFatalVarName,
                    services.TreatErrorsAsFatal);
                runspace.SessionStateProxy.SetVariable(TreatWarningsAsFatalVarName,
                    services.TreatWarningsAsFatal);
                // The script gets the live services object, so it can log, check cancellation or
                // terminate the job itself.
                runspace.SessionStateProxy.SetVariable(ModuleRuntimeVarName,
                    services);

                // Do a syntax check on the script.

                try
                {
                    // The engine's $ExecutionContext gives access to InvokeCommand.NewScriptBlock.
                    // That call parses the script into a script block without running it, so parse
                    // errors are reported before any side effects happen.
                    var engineObj = runspace.SessionStateProxy.GetVariable("ExecutionContext");
                    var engineIntrinsics = engineObj as EngineIntrinsics;
                    // If the lookup does not yield EngineIntrinsics, this line throws outside the
                    // inner try. The outer empty catch then skips the syntax check, and the script
                    // still runs.
                    var invoker = engineIntrinsics.InvokeCommand;
                    try
                    {
                        services.StartLogActivity("Checking the syntax of the specified PowerShell script");
                        invoker.NewScriptBlock(scriptText);
                        services.LogMessage("The syntax of the script is OK.");
                    }
                    catch (RuntimeException syntaxEx)
                    {
                        services.LogErrorMessage(syntaxEx.Message + " "
                            + Helper.ConvertNewLinesFromUnixToEnvironment(syntaxEx.ErrorRecord.InvocationInfo.PositionMessage));

                        if (services.TreatErrorsAsFatal)
                            services.TerminateJob();

                        // A parse error always ends the step with null, even when errors are not
                        // fatal. A script that does not parse is never run.
                        return null;
                    }
                    catch (Exception ex)
                    {
                        services.LogErrorMessage(ex.Message);

                        // Any other failure during the check stops the step only when errors are
                        // fatal. Otherwise execution falls through and the script runs anyway.
                        if (services.TreatErrorsAsFatal)
                        {
                            services.TerminateJob();
                            return null;
                        }
                    }
                    finally
                    {
                        // Closes the "Checking the syntax" activity on every exit path, including
                        // the returns above, so log activities stay nested.
                        services.EndLogActivity();
                    }
                }
                catch
                {
                    // Do nothing: do not treat errors here as fatal.
                }

                // Execute the script.

                try
                {
                    services.StartLogActivity("Running the specified PowerShell script");

                    pipeline = runspace.CreatePipeline(scriptText);
                    pipeline.Invoke();

                    // The pipeline state is logged, for example "Completed" or "Failed". Script
                    // errors that do not throw still leave Invoke() returning normally.
                    services.LogMessage("Finished running.  Pipeline state = " + Convert.ToString(
                        pipeline.PipelineStateInfo.State));

                    // Returning inside the try still runs all three finally blocks. The pipeline
                    // is disposed, the runspace is closed and both log activities end.
                    return outgoingFileSet;
                }
                catch (Exception ex)
                {
                    services.LogErrorMessage("Failed to run the PowerShell script to completion.  "
                       + ex.Message);

                    if (services.TreatErrorsAsFatal)
                        services.TerminateJob();

                    // After a failed run, the files the script collected before failing are still
                    // returned rather than null. Only TerminateJob signals a fatal stop.
                    return outgoingFileSet;
                }
                finally
                {
                    // Ends the "Running" activity opened above, before the outer "PowerShell
                    // script" activity is ended.
                    services.EndLogActivity();
                }
            }
            catch (Exception ex)
            {
                services.LogErrorMessage("Failed to run the PowerShell script.  "
                    + ex.Message);

                if (services.TreatErrorsAsFatal)
                    services.TerminateJob();

                // A failure while creating or opening the runspace, or while setting variables,
                // also returns the still-empty outgoing set.
                return outgoingFileSet;
            }
            finally
            {
                if (pipeline != null)
                    pipeline.Dispose();

                // An opened runspace is closed, then every runspace is disposed. The flag exists
                // because a non-null runspace does not mean it was opened.
                if (runspaceIsOpen)
                    runspace.Close();
                if (runspace != null)
                    runspace.Dispose();

                // Pairs with the StartLogActivity("PowerShell script") made before the try, on
                // every path out of this method.
                services.EndLogActivity();
            }
        }

        //**********************************************************************************************************
        // Dispose Method
        //
        /// <inheritdoc cref="IDisposable.Dispose()"/>
        public void Dispose()
        {
            //----- Release resources. -----
        }
    }
}
