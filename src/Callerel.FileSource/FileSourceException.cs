using System;
using System.Runtime.Serialization;

namespace Callerel.FileSource
{
	/// <summary>
	/// Reports a FileSource configuration that can't be used; the message is meant for the user.
	/// </summary>
	[Serializable]
	internal class FileSourceException : Exception
	{
		public FileSourceException() : base("")
		{
		}

		public FileSourceException(string message) : base(message)
		{
		}

		public FileSourceException(string message, Exception innerException) : base(message, innerException)
		{
		}

		protected FileSourceException(SerializationInfo info, StreamingContext context) : base(info, context)
		{
		}
	}
}
