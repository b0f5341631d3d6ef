using System;
using System.Windows.Forms;
using Callerel.DataBatcherModuleItf;

namespace Callerel.FileSink
{
	internal abstract class Module : IModuleIdentity
	{
		// ---------------------------------------------------------------
		#region Implentation of IModuleIdentity interface

		public Guid Id
		{
			get
			{
				// This Guid identifies the module to the host; changing it makes existing steps
				// stop matching this module.
				return new Guid("651e9103-d0e8-4ac2-8d65-26aaf371982d");
			}
		}

		public Version Version
		{
			get
			{
				return new Version(1, 0, 0, 0);
			}
		}

		public string Name
		{
			get
			{
				return "File Sink";
			}
		}

		public string Description
		{
			get
			{
				return "Saves to disk the set of filenames that is supplied by the previous step in the job.";
			}
		}

		#endregion
	}
}
