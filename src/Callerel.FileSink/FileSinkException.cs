using System;
using System.Runtime.Serialization;

namespace Callerel.FileSink
{
	/// <summary>
	/// Reports a FileSink configuration or action that can't be used; the message is meant for the user.
	/// </summary>
	[Serializable]
	internal class FileSinkException : Exception
	{
		public FileSinkException() : base("")
		{
		}

		public FileSinkException(string message) : base(message)
		{
		}

		public FileSinkException(string message, Exception innerException) : base(message, innerException)
		{
		}

		protected FileSinkException(SerializationInfo info, StreamingContext context) : base(info, context)
		{
		}
	}
}
