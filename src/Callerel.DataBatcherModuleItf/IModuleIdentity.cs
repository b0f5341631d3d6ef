using System;

namespace Callerel.DataBatcherModuleItf
{
	
	/// <summary>
	///		Encapsulates the module identity, i.e. the id, name, version and description.
	/// </summary>
	public interface IModuleIdentity
	{
	
		/// <summary>
		///		Gets the module's globally unique id.
		/// </summary>
		/// <value>
		///		The module's globally unique id.
		/// </value>
		Guid Id
		{
			// The module is identified by this id rather than by its name, so it must stay the
			// same across versions of the module.
			get;
		}

		/// <summary>
		///		Gets the module's version.
		/// </summary>
		/// <value>
		///		The module's version.
		/// </value>
		Version Version
		{
			// Carried next to the id so that different builds of the same module can be told
			// apart.
			get;
		}

		/// <summary>
		///		Gets the module's name.
		/// </summary>
		/// <value>
		///		The module's name.
		/// </value>
		string Name
		{
			get;
		}
		
		/// <summary>
		///		Gets the module's description.
		/// </summary>
		/// <value>
		///		The module's description.
		/// </value>
		string Description
		{
			get;
		}
	}
}
