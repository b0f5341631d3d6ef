using System;
using System.Runtime.Serialization;

namespace Callerel.BatchFile
{
	/// <summary>
	/// Reports a BatchFile configuration that can't be used; the message is meant for the user.
	/// </summary>
	[Serializable]
	internal class BatchFileException : Exception
	{
		public BatchFileException() : base("")
		{
		}

		public BatchFileException(string message) : base(message)
		{
		}

		public BatchFileException(string message, Exception innerException) : base(message, innerException)
		{
		}

		protected BatchFileException(SerializationInfo info, StreamingContext context) : base(info, context)
		{
		}
	}
}
