using System;
using Callerel.DataBatcherModuleItf;

namespace Callerel.FileSource
{
#region Module (base class)
	/// <summary>
	/// Base class for all job modules.
	/// </summary>
	internal abstract class Module : IModuleIdentity
	{	
		/// <summary>
		/// The unique id of this module. This value <b>must</b> be altered when copying
		/// this code for a different module.
		/// </summary>
		public Guid Id
		{
			// A new Guid is built from the same string on each call, so every read gives an equal
			// value.
			get{ return new Guid("d195053c-67f7-4421-892a-84a253a2c5d9"); }
		}
	
		/// <summary>
		/// The version of this module.
		/// </summary>
		public Version Version
		{
			// Reported to the about box by ShowAboutBox; raise it here when the module changes.
			get{ return new Version(1, 0, 0, 0); }
		}
	
		/// <summary>
		/// Gets a descriptive name for this module.
		/// </summary>
		public string Name
		{
			get{ return "File Source"; }
		} 	

		/// <summary>
		/// Gets a description of this module: what it does, etc.
		/// </summary>
		public string Description
		{ 
			// Fixed text, read by the host through IModuleIdentity.
			get{ return "Supplies the next step in the job with a set of filenames."; }
		}
	}
#endregion
}
