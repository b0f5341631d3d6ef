using System;
using System.Runtime.Serialization;

namespace Callerel.FilesAndFolders
{
	/// <summary>
	/// Reports an action or configuration that can't be used; the message is meant for the user.
	/// </summary>
	[Serializable]
	internal class FilesAndFoldersException : Exception
	{
		public FilesAndFoldersException() : base("")
		{
		}

		public FilesAndFoldersException(string message) : base(message)
		{
		}

		public FilesAndFoldersException(string message, Exception innerException) : base(message, innerException)
		{
		}

		protected FilesAndFoldersException(SerializationInfo info, StreamingContext context) : base(info, context)
		{
		}
	}
}
