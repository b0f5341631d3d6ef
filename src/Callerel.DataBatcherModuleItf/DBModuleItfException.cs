using System;
using System.Runtime.Serialization;

namespace Callerel.DataBatcherModuleItf
{
    /// <summary>
    /// Serializable together with the protected serialization constructor, so the exception
    /// survives crossing serialization boundaries; the parameterless constructor gives an empty
    /// Message, not the default text.
    /// </summary>
    [Serializable]
    public class DBModuleItfException : Exception
    {
        // Constructors
        public DBModuleItfException()
            : base(String.Empty)
        {
        }
        
        public DBModuleItfException(string message)
            : base(message)
        {
        }

        /// <summary>
        /// Keeps the underlying failure as InnerException for the host.
        /// </summary>
        public DBModuleItfException(string message, Exception innerException)
            : base(message, innerException)
        {
        }

        // Needed for custom exception serialization. If there are no new class member variables, just call base constructor.
        protected DBModuleItfException(SerializationInfo info, StreamingContext context) 
            : base(info, context)
        {
        }
    }
}
