/*
 * An exception type for this module, internal by default, whose constructors pass their arguments
 * straight to Exception.
 */
using System;

namespace Callerel.RegisterDBModule
{
	class RegisterDBModuleException : Exception
	{
		/// <summary>
		/// Passes an empty message, so Exception's own default message is not used.
		/// </summary>
		public RegisterDBModuleException() : base("")
		{
		}
		
		public RegisterDBModuleException(string message) : base(message)
		{
		}
		
		public RegisterDBModuleException(string message, Exception innerException) : base(message, innerException)
		{
		}
	}
}
