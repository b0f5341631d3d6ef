namespace Callerel.DataBatcherModuleItf
{
	using System;
	using System.Security.Permissions;

	/// <summary>
	/// Represents a ModuleRuntime object in a remote AppDomain.
	/// </summary>
	internal class ModuleRuntimeProxy : MarshalByRefObject, IModuleRuntime, IModuleIdentity
	{
		/// <summary>
		/// The wrapped runtime object; members forward to it unchanged, with no checks of their
		/// own.
		/// </summary>
		IModuleRuntime    m_imr;

		/// <summary>
		/// Initializes the ModuleRuntimeProxy object.
		/// </summary>
		public ModuleRuntimeProxy(IModuleRuntime imr)
		{
			m_imr = imr;
		}

		/// <summary>
		/// Keeps the remote object alive indefinitely.
		/// </summary>
		[SecurityPermission(SecurityAction.Demand, Flags=SecurityPermissionFlag.Infrastructure)]
		public override object InitializeLifetimeService()
		{
			// No lease expiry, matching the loader and the configuration proxy.
			return null;
		}

		#region IModuleIdentity members

		/// <summary>
		/// Returns the assigned unique identifier for the module.
		/// </summary>
		public Guid Id
		{
			get
			{
				return m_imr.Id;
			}
		}
		
		/// <summary>
		/// Returns the version number for the module.
		/// </summary>
		public Version Version
		{
			get
			{
				return m_imr.Version;
			}
		}

		/// <summary>
		/// Returns the user-friendly name of the module.
		/// </summary>
		public string Name
		{
			get
			{
				return m_imr.Name;
			}
		}
		
		/// <summary>
		/// Returns a longer, user-friendly description of the module's purpose.
		/// </summary>
		public string Description
		{
			get
			{
				return m_imr.Description;
			}
		}

		#endregion

		#region IModuleRuntime members

		/// <summary>
		/// Invokes the plugin module at runtime.
		/// </summary>
		public FileSet ExecuteStep(string configXml, FileSet incomingFileSet, IModuleRuntimeServices services)
		{
			// The incoming file set, services object and the result cross the domain boundary
			// through this call unchanged.
			return m_imr.ExecuteStep(configXml, incomingFileSet, services);
		}

		#endregion

		/// <summary>
		/// Cleans up resources.
		/// </summary>
		public void Dispose()
		{
			m_imr.Dispose();
		}
	}
}
