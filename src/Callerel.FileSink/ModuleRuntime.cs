using System;
using System.Globalization;
using Callerel.DataBatcherModuleItf;

namespace Callerel.FileSink
{
	internal class ModuleRuntime : Module, IModuleRuntime
	{
		// ---------------------------------------------------------------
		#region Implementation of IModuleRuntime interface

		public FileSet ExecuteStep(string configXml, FileSet incomingFileSet, IModuleRuntimeServices services)
		{
			services.LogMessage("Outgoing FileSet = incoming FileSet.");
			// An empty configuration means no actions; the file set passes straight through.
			if (configXml.Length == 0)
			{
				return incomingFileSet;
			}

			// Create a new configuration object and initialize it with the XML.
			Actions cfg = new Actions();
			try
			{
				int numBadActions = cfg.Load(configXml);
				// Any bad action aborts the whole step, even though Load kept the good ones.
				if (numBadActions > 0)
				{
					throw new FileSinkException(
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
				// Whether to stop the job is left to the host setting; the step itself always
				// returns the incoming set.
				if (services.TreatErrorsAsFatal)
				{
					services.TerminateJob();
				}
				return incomingFileSet;
			}

			// If we have been asked to cancel, bail before we really start.
			if (services.IsCancelled)
			{
				return incomingFileSet;
			}

			// Sequentially call Execute() on each Action object.
			int totalNumActions = cfg.Count;
			int curActionNum = 0;
			foreach (Action action in cfg)
			{
				action.Execute(services, incomingFileSet);
				curActionNum++;
				services.Progress((int)(((float)curActionNum / (float)totalNumActions) * 100.0f));
				if (services.IsCancelledOrTerminated)
				{
					return incomingFileSet;
				}
			}
			// Guards against dividing by zero when the configuration holds no actions.
			if (totalNumActions > 0)
			{
				services.Progress((int)(((float)curActionNum / (float)totalNumActions) * 100.0f));
			}

			// Return the incoming FileSet as the outgoing FileSet since we don't
			// modify the FileSet.
			return incomingFileSet;
		}

		public void Dispose()
		{
		}

		#endregion
	}
}
