/*
 * Identity that the module's derived classes share: a fixed Id, version, name and description,
 * each built anew on every read.
 */
using System;
using Callerel.DataBatcherModuleItf;

namespace Callerel.FilesAndFolders
{
	internal abstract class Module : IModuleIdentity
	{
		// ---------------------------------------------------------------
		#region Implentation of IModuleIdentity interface

		public Guid Id
		{
			get
			{
				// Parsed from a constant string, so every instance and every read reports the same
				// Id.
				return new Guid("98219816-bb1c-42ef-a788-6d346624add1");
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
				return "Files and Folders";
			}
		}

		public string Description
		{
			get
			{
				return "Copies, creates, deletes, touches and changes the attributes of files and folders, and creates shortcuts to them.";
			}
		}

		#endregion
	}
}
