using System;
using System.Globalization;
using Callerel.DataBatcherModuleItf;

namespace Callerel.FilesAndFolders
{
	internal class ModuleRuntime : Module, IModuleRuntime
	{
		// ---------------------------------------------------------------
		#region Implementation of IModuleRuntime interface

		/// <summary>
		/// Runs the step's actions in order; each adds the items it acted on to the one outgoing
		/// FileSet, which is returned.  Returns null when the configuration is invalid.
		/// </summary>
		public FileSet ExecuteStep(string configXml, FileSet incomingFileSet, IModuleRuntimeServices services)
		{
			// Create a new configuration object and initialize it with the XML.
			Actions cfg = new Actions();
			try
			{
				int numBadActions = cfg.Load(configXml);
				// Any action that fails to load makes the whole configuration invalid.
				if (numBadActions > 0)
				{
					throw new FilesAndFoldersException(
						String.Format(
							CultureInfo.InvariantCulture,
							"{0} item(s) could not be loaded.",
							numBadActions.ToString(CultureInfo.InvariantCulture)
							)
						);
				}
			}
			catch (Exception e)
			{
				services.LogErrorMessage("The configuration XML is invalid.  " + e.Message);
				if (services.TreatErrorsAsFatal)
				{
					services.TerminateJob();
				}
				return null;
			}

			FileSet outgoingFileSet = new FileSet();

			// If we have been asked to cancel, bail before we really start.
			if (services.IsCancelled)
			{
				return outgoingFileSet;
			}

			// Sequentially call Execute() on each Action object.
			int totalNumActions = cfg.Count;
			int curActionNum = 0;
			foreach (Action action in cfg)
			{
				action.Execute(services, incomingFileSet, outgoingFileSet);
				curActionNum++;
				services.Progress((int)(((float)curActionNum / (float)totalNumActions) * 100.0f));
				if (services.IsCancelledOrTerminated)
				{
					break;
				}
			}

			return outgoingFileSet;
		}

		public void Dispose()
		{
		}

		#endregion
	}
}
