using System;
using System.Xml;
using Callerel.DataBatcherModuleItf;

namespace Callerel.FileSink
{
	/// <summary>
	/// Base-class for classes that represent various actions that you 
	/// can perform on files.
	/// </summary>
	internal abstract class Action
	{
		// ---------------------------------------------------------------
		#region Constructors

		protected Action()
		{
		}

		#endregion


		// ---------------------------------------------------------------
		#region Public methods

		public abstract void Load(XmlElement element);
		/// <summary>
		/// Writes this action's settings into the given 'Action' element, which the caller has
		/// already created and appended to the document.
		/// </summary>
		public abstract void Save(XmlDocument doc, XmlElement action);
		/// <summary>
		/// The file set is passed for reading only; the runtime hands the same instance on as the
		/// step's output.
		/// </summary>
		public abstract void Execute(IModuleRuntimeServices services, FileSet incomingFS);
		public abstract bool Find(string searchText);

		#endregion
	}
}
