using System;
using System.Runtime.Serialization;

namespace Callerel.PowerShell
{
    /// <summary>
    /// Reports a PowerShell step configuration that can't be used; the message is meant for the user.
    /// </summary>
    [Serializable]
    internal class PowerShellException : Exception
    {
        public PowerShellException() : base("")
        {
        }

        public PowerShellException(string message) : base(message)
        {
        }

        public PowerShellException(string message, Exception innerException) : base(message, innerException)
        {
        }

        protected PowerShellException(SerializationInfo info, StreamingContext context) : base(info, context)
        {
        }
    }
}
