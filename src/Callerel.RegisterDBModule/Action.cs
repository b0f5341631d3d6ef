/*
 * Names three choices: install a module, uninstall it, or do nothing.
 */
using System;
using Callerel.DataBatcherModuleItf;
using Callerel.RegisterDBModule.Properties;

namespace Callerel.RegisterDBModule
{
    internal enum Action
    {
        InstallModule,
        UninstallModule,
        DoNothing
    }
}
