namespace Callerel.DataBatcherModuleItf
{
	/// <summary>
	///		Encapsulates a module at runtime (i.e. executing in the build engine process).
	/// </summary>
	public interface IModuleRuntime : IModuleIdentity
	{

		/// <summary>
		///		Executes the module step.
		/// </summary>
		/// <param name="configXml">
		///		The step configuration Xml.
		/// </param>
		/// <param name="incomingFileSet">
		///		Incoming file-set.
		/// </param>
		/// <param name="services">
		///		Services provided by the build engine.
		/// </param>
		/// <returns>
		///		Outgoing file-set.
		/// </returns>
		/// <exclude/>
		FileSet ExecuteStep(
			string configXml,
			FileSet incomingFileSet,
			IModuleRuntimeServices services);
		
		/// <summary>
		///		Disposes of IModuleRuntime.
		/// </summary>
		void Dispose();
	}
}
