/*
 * Loads a plugin's configuration and runtime assemblies from file paths, creates the named types
 * by reflection, and returns them wrapped in proxy objects that derive from MarshalByRefObject.
 * Initialize must run first, because every other method reads the paths, type names and activity
 * log it stores. The loaded assemblies are cached in fields shared by CheckStatus,
 * NewConfigInstance and NewRuntimeInstance, so an assembly loaded by one is reused by the others.
 * CheckStatus runs thirteen numbered diagnostic checks in a fixed order, where each check is
 * skipped when a check it depends on did not succeed, and reports progress through an optional
 * callback.
 */
namespace Callerel.DataBatcherModuleItf
{
	using System;
	using System.IO;
	using System.Reflection;
	using System.Windows.Forms;
	using System.Globalization;
	using System.Security.Permissions;

	/// <summary>
	/// Loads a plugin module (configuration portion and runtime portion).
	/// </summary>
	[ReflectionPermission(SecurityAction.Demand, Unrestricted=true)]
	public class PluginModuleLoader : MarshalByRefObject
	{
		#region Feedback support...

		/// <summary>
		/// Represents a method that receives notifications of <see cref='PluginModuleLoader.CheckStatus'/> progress.
		/// </summary>
		public delegate void CheckStatusFeedback(int checkNumber, string activity, bool finished, string result);

		#endregion

		#region Resources...

		/// <summary>
		/// Assembly paths and type names, set only by Initialize and read by the load, instantiate
		/// and check methods.
		/// </summary>
		string  m_configAssemblyFQP;
		string  m_configTypeName;
		string  m_runtimeAssemblyFQP;
		string  m_runtimeTypeName;
		
		/// <summary>
		/// Receives messages from assembly loading and instantiation; CheckStatus reports through
		/// its feedback delegate instead.
		/// </summary>
		IActivityLogWriter  m_engineActivityLog;

		/// <summary>
		/// Cached assemblies; null until a load succeeds, so a failed load is retried on the next
		/// request.
		/// </summary>
		Assembly  m_configAssembly;
		Assembly  m_runtimeAssembly;

		/// <summary>
		/// Number and activity of the check in progress, stored by StartCheck so that EndCheck can
		/// repeat them to the callback.
		/// </summary>
		int     m_checkNumber;
		string  m_checkActivity;

		#endregion

		/// <summary>
		/// Keeps the remote object alive indefinitely.
		/// </summary>
		[SecurityPermission(SecurityAction.Demand, Flags=SecurityPermissionFlag.Infrastructure)]
		public override object InitializeLifetimeService()
		{
			// A null lease makes the remoting lifetime service keep this loader alive for as long
			// as the process runs, instead of dropping it after an idle timeout.
			return null;
		}

		/// <summary>
		/// Initializes the PluginModuleLoader object.
		/// </summary>
		public void Initialize
		(
			string             configAssemblyFQP,
			string             configTypeName,
			string             runtimeAssemblyFQP,
			string             runtimeTypeName,
			IActivityLogWriter engineActivityLog
		)
		{
			// Only stores the values; bad paths or type names show up later as logged failures or
			// as failed checks in CheckStatus.
			m_configAssemblyFQP = configAssemblyFQP;
			m_configTypeName    = configTypeName;
			m_runtimeAssemblyFQP = runtimeAssemblyFQP;
			m_runtimeTypeName    = runtimeTypeName;
			m_engineActivityLog = engineActivityLog;
		}

		/// <summary>
		/// Returns a new instance of the plugin module's configuration section.
		/// </summary>
		public IModuleConfig NewConfigInstance()
		{
			// A null assembly means the load failed and LoadConfigAssembly has already logged why.
			Assembly  assembly = LoadConfigAssembly();
			
			if (assembly == null)
				return null;

			try
			{
				object  obj;

				// CreateInstance returns null when no type has this name, so null is turned into
				// an exception and reported by the outer catch.
				obj = assembly.CreateInstance(m_configTypeName);
				if (obj == null)
					throw new DBModuleItfException("Failed to instantiate the configuration type.");

				IModuleConfig  mc;

				try
				{
					// A failed cast throws InvalidCastException, which is replaced here by a
					// message naming the missing interface.
					mc = (IModuleConfig)obj;
				}
				catch
				{
					throw new DBModuleItfException("The configuration type doesn't implement 'IModuleConfig'.");
				}

				m_engineActivityLog.LogMessage("Successfully instantiated the configuration type.");
				// The proxy is a MarshalByRefObject, so a caller in another AppDomain gets a
				// reference to this instance rather than a serialized copy.
				return new ModuleConfigProxy(mc);
			}
			catch(Exception e)
			{
				// Every failure ends here; only the message is logged and the caller gets null
				// instead of an exception.
				m_engineActivityLog.LogErrorMessage(e.Message);
				return null;
			}
		}

		/// <summary>
		/// Returns a new instance of the plugin module's runtime section.
		/// </summary>
		public IModuleRuntime NewRuntimeInstance()
		{
			// Same flow as NewConfigInstance, but using the runtime assembly, the runtime type
			// name and IModuleRuntime.
			Assembly  assembly = LoadRuntimeAssembly();

			if (assembly == null)
				return null;

			try
			{
				object  obj;

				obj = assembly.CreateInstance(m_runtimeTypeName);
				if (obj == null)
					throw new DBModuleItfException("Failed to instantiate the runtime type.");

				IModuleRuntime  mr;

				try
				{
					mr = (IModuleRuntime)obj;
				}
				catch
				{
					throw new DBModuleItfException("The runtime type doesn't implement 'IModuleRuntime'.");
				}

				m_engineActivityLog.LogMessage("Successfully instantiated the runtime type.");
				// The runtime proxy is likewise a MarshalByRefObject and forwards every call to
				// the wrapped instance.
				return new ModuleRuntimeProxy(mr);
			}
			catch(Exception e)
			{
				m_engineActivityLog.LogErrorMessage(e.Message);
				return null;
			}
		}

		/// <summary>
		/// Confirms that the plugin module is correctly configured, and can be used in an actual job.
		/// </summary>
		/// <param name="id">Unique plugin module identifier (from metainfo).</param>
		/// <param name="versionNumber">Version number (from metainfo).</param>
		/// <param name="name">The module name (from metainfo).</param>
		/// <param name="description">The module description (from metainfo).</param>
		/// <param name="supportsAboutBox">True if the module supports the About box (from metainfo).</param>
		/// <param name="supportsStepConfig">True if the module has a Step Configuration dialog box (from metainfo).</param>
		/// <param name="supportsStaticConfig">True if the module has a Static Configuration dialog box (from metainfo).</param>
		/// <param name="feedback">A callback that receives progress notifications for each check.</param>
		/// <param name="moduleOK">True if the plugin module passed all tests.</param>
		/// <param name="result">Description of the problems found, or success verification.</param>
		/// <remarks>
		/// When the method is called by the Job Editor, the parameters <i>id</i>, <i>versionNumber</i>, <i>name</i>,
		/// <i>description</i>, <i>supportsAboutBox</i>, <i>supportsStepConfig</i>, and <i>supportsStaticConfig</i> are all retrieved from the metainfo file.
		/// </remarks>
		public void CheckStatus
		(
			Guid                     id,
			Version                  versionNumber,
			string                   name,
			string                   description,
			bool                     supportsAboutBox,
			bool                     supportsStepConfig,
			bool                     supportsStaticConfig,
			CheckStatusFeedback      feedback,
			out bool                 moduleOK,
			out string               result
		)
		{
			// Starts out as success; each failed check clears moduleOK, and nothing sets it back
			// to true.
			moduleOK = true;
			result = "The plugin module is OK.";

			#region Check item status display values...

			// Per-check status: OMITTED covers both "not run yet" and "skipped", so a dependent
			// check runs only on OK.
			const int OMITTED = 0;
			const int OK      = 1;
			const int FAILED  = -1;

			#endregion

			#region Check item indices...

			int itemPath_cfg = OMITTED;
			int itemFile_cfg = OMITTED;
			int itemPath_rtm = OMITTED;
			int itemFile_rtm = OMITTED;
			int itemLoad_cfg = OMITTED;
			int itemLoad_rtm = OMITTED;
			int itemInst_cfg = OMITTED;
			int itemInst_rtm = OMITTED;

			#endregion

			// Check numbers go from 1 to 13 and are incremented between the checks.
			int checkNumber = 1;

			#region Test "Validity of the configuration assembly pathname..."

			StartCheck(feedback, checkNumber, "Validity of the configuration assembly pathname...");

			try
			{
				// Called only for its exceptions (null, empty or malformed path); the returned
				// full path is discarded.
				Path.GetFullPath(m_configAssemblyFQP);

				itemPath_cfg = OK;
				EndCheck(feedback, "OK");
			}
			catch(Exception e)
			{
				moduleOK = false;
				itemPath_cfg = FAILED;
				EndCheck(feedback, "FAILED.  " + e.Message);
			}

			#endregion

			checkNumber++;

			#region Test "Existence of the configuration assembly..."

			StartCheck(feedback, checkNumber, "Existence of the configuration assembly...");

			// Runs only after a valid path. For example, an invalid config path makes checks 2, 5,
			// 7 and 9 report SKIPPED, and 11 to 13 as well, because cfg stays null.
			if (itemPath_cfg == OK)
			{
				// File.Exists returns false instead of throwing, so a missing or unreadable file
				// is reported as "doesn't exist".
				if (File.Exists(m_configAssemblyFQP))
				{
					itemFile_cfg = OK;
					EndCheck(feedback, "OK");
				}
				else
				{
					moduleOK = false;
					itemFile_cfg = FAILED;
					EndCheck(feedback, "FAILED.  File doesn't exist.");
				}
			}
			else
				EndCheck(feedback, "SKIPPED");

			#endregion

			checkNumber++;

			#region Test "Validity of the runtime assembly pathname..."

			StartCheck(feedback, checkNumber, "Validity of the runtime assembly pathname...");

			try
			{
				Path.GetFullPath(m_runtimeAssemblyFQP);

				itemPath_rtm = OK;
				EndCheck(feedback, "OK");
			}
			catch(Exception e)
			{
				moduleOK = false;
				itemPath_rtm = FAILED;
				EndCheck(feedback, "FAILED.  " + e.Message);
			}

			#endregion

			checkNumber++;

			#region Test "Existence of the runtime assembly..."

			StartCheck(feedback, checkNumber, "Existence of the runtime assembly...");

			if (itemPath_rtm == OK)
			{
				if (File.Exists(m_runtimeAssemblyFQP))
				{
					itemFile_rtm = OK;
					EndCheck(feedback, "OK");
				}
				else
				{
					moduleOK = false;
					itemFile_rtm = FAILED;
					EndCheck(feedback, "FAILED.  File doesn't exist.");
				}
			}
			else
				EndCheck(feedback, "SKIPPED");

			#endregion

			checkNumber++;

			#region Test "Ability to load the configuration assembly..."

			StartCheck(feedback, checkNumber, "Ability to load the configuration assembly...");

			if (itemFile_cfg == OK)
			{
				try
				{
					// The loaded assembly is stored in the shared field, so a later
					// NewConfigInstance reuses it instead of loading it again.
					m_configAssembly = Assembly.LoadFrom(m_configAssemblyFQP);

					itemLoad_cfg = OK;
					EndCheck(feedback, "OK");
				}
				catch(Exception e)
				{
					moduleOK = false;
					itemLoad_cfg = FAILED;
					EndCheck(feedback, "FAILED.  " + e.Message);
				}
			}
			else
				EndCheck(feedback, "SKIPPED");

			#endregion

			checkNumber++;

			#region Test "Ability to load the runtime assembly..."

			StartCheck(feedback, checkNumber, "Ability to load the runtime assembly...");

			if (itemFile_rtm == OK)
			{
				try
				{
					// Loaded separately from the config assembly even when both paths are the
					// same; the sharing shortcut is only in LoadConfigAssembly and
					// LoadRuntimeAssembly.
					m_runtimeAssembly = Assembly.LoadFrom(m_runtimeAssemblyFQP);

					itemLoad_rtm = OK;
					EndCheck(feedback, "OK");
				}
				catch(Exception e)
				{
					moduleOK = false;
					itemLoad_rtm = FAILED;
					EndCheck(feedback, "FAILED.  " + e.Message);
				}
			}
			else
				EndCheck(feedback, "SKIPPED");

			#endregion

			object              cfgObj;
			object              rtmObj;
			IModuleConfig       cfg;
			IModuleRuntime      rtm;

			checkNumber++;

			// Needed for definite assignment, because cfgObj is read in a later branch that the
			// compiler cannot link to this one.
			cfgObj = null;

			#region Test "Ability to instantiate the configuration type..."

			StartCheck(feedback, checkNumber, "Ability to instantiate the configuration type...");
			
			if (itemLoad_cfg == OK)
			{
				try
				{
					// Unlike NewConfigInstance, this message includes the type name, so the user
					// can see which name was not found.
					cfgObj = m_configAssembly.CreateInstance(m_configTypeName);

					if (cfgObj == null)
						throw new DBModuleItfException(String.Format(CultureInfo.InvariantCulture, "Type '{0}' doesn't exist in the assembly.", m_configTypeName));

					itemInst_cfg = OK;
					EndCheck(feedback, "OK");
				}
				catch(Exception e)
				{
					moduleOK = false;
					itemInst_cfg = FAILED;
					EndCheck(feedback, "FAILED.  " + e.Message);
				}
			}
			else
				EndCheck(feedback, "SKIPPED");

			#endregion

			checkNumber++;

			rtmObj = null;

			#region Test "Ability to instantiate the runtime type..."

			StartCheck(feedback, checkNumber, "Ability to instantiate the runtime type...");

			if (itemLoad_rtm == OK)
			{
				try
				{
					// A constructor that throws ends up in the catch below and is reported with
					// that exception's message.
					rtmObj = m_runtimeAssembly.CreateInstance(m_runtimeTypeName);

					if (rtmObj == null)
						throw new DBModuleItfException(String.Format(CultureInfo.InvariantCulture, "Type '{0}' doesn't exist in the assembly.", m_runtimeTypeName));

					itemInst_rtm = OK;
					EndCheck(feedback, "OK");
				}
				catch(Exception e)
				{
					moduleOK = false;
					itemInst_rtm = FAILED;
					EndCheck(feedback, "FAILED.  " + e.Message);
				}
			}
			else
				EndCheck(feedback, "SKIPPED");

			#endregion

			// Checks 9 and 10 cast the created objects; a cast failure leaves cfg or rtm null,
			// which is what checks 11 to 13 test for.
			checkNumber++;

			cfg = null;

			#region Test "Configuration type implements the IModuleConfig interface..."

			StartCheck(feedback, checkNumber, "Configuration type implements the IModuleConfig interface...");

			if (itemInst_cfg == OK)
			{
				try
				{
					// Kept separate from instantiation, so a type that exists but lacks the
					// interface gets its own failure line.
					cfg = (IModuleConfig)cfgObj;

					EndCheck(feedback, "OK");
				}
				catch
				{
					cfg = null;
					moduleOK = false;
					EndCheck(feedback, String.Format(CultureInfo.InvariantCulture, "FAILED.  The type doesn't implement interface '{0}'.", typeof(IModuleConfig).ToString()));
				}
			}
			else
				EndCheck(feedback, "SKIPPED");

			#endregion

			checkNumber++;

			rtm = null;

			#region Test "Runtime type implements the IModuleRuntime interface..."

			StartCheck(feedback, checkNumber, "Runtime type implements the IModuleRuntime interface...");

			if (itemInst_rtm == OK)
			{
				try
				{
					// A failure here leaves rtm null, so checks 11 and 12 are skipped, but check
					// 13 can still run on cfg alone.
					rtm = (IModuleRuntime)rtmObj;

					EndCheck(feedback, "OK");
				}
				catch
				{
					rtm = null;
					moduleOK = false;
					EndCheck(feedback, String.Format(CultureInfo.InvariantCulture, "FAILED.  The type doesn't implement interface '{0}'.", typeof(IModuleRuntime).ToString()));
				}
			}
			else
				EndCheck(feedback, "SKIPPED");

			#endregion

			checkNumber++;

			#region Test "Validity of the plugin module's identity..."

			StartCheck(feedback, checkNumber, "Validity of the plugin module's identity...");

			// Config and runtime are compared first, then config against the values the caller
			// passed in; the first mismatch throws, so one run reports at most one mismatch for
			// this check.
			if ((cfg != null) && (rtm != null))
			{
				try
				{
					if (cfg.Id != rtm.Id)
						throw new DBModuleItfException("Mismatch between the config type's identifier and the runtime type's identifier.");

					if (cfg.Version != rtm.Version)
						throw new DBModuleItfException("Mismatch between the config type's version number and the runtime type's version number.");

					if (cfg.Id != id)
						throw new DBModuleItfException(String.Format(CultureInfo.InvariantCulture, "Mismatch between the real identifier ({0}) and the cached identifier ({1}).", cfg.Id, id));

					// Version overloads != to compare values, so two equal versions created
					// separately still match.
					if (cfg.Version != versionNumber)
						throw new DBModuleItfException(String.Format(CultureInfo.InvariantCulture, "Mismatch between the real version number ({0}) and the cached version number ({1}).", cfg.Version, versionNumber));

					EndCheck(feedback, "OK");
				}
				catch(Exception e)
				{
					moduleOK = false;
					EndCheck(feedback, String.Format(CultureInfo.InvariantCulture, "FAILED.  {0}", e.Message));
				}
			}
			else
				EndCheck(feedback, "SKIPPED");

			#endregion

			checkNumber++;

			#region Test "Consistency of the plugin module's name and description..."

			StartCheck(feedback, checkNumber, "Consistency of the plugin module's name and description...");

			if ((cfg != null) && (rtm != null))
			{
				try
				{
					// String != compares contents, case-sensitively, so names that differ only in
					// letter case fail this check.
					if (cfg.Name != rtm.Name)
						throw new DBModuleItfException("Mismatch between the config type's module name and the runtime type's module name.");
					
					if (cfg.Description != rtm.Description)
						throw new DBModuleItfException("Mismatch between the config type's description and the runtime type's description.");

					if (cfg.Name != name)
						throw new DBModuleItfException(String.Format(CultureInfo.InvariantCulture, "Mismatch between the real module name ({0}) and the cached module name ({1}).", cfg.Name, name));
					
					if (cfg.Description != description)
						throw new DBModuleItfException("Mismatch between the real description and the cached description.");

					EndCheck(feedback, "OK");
				}
				catch(Exception e)
				{
					moduleOK = false;
					EndCheck(feedback, String.Format(CultureInfo.InvariantCulture, "FAILED.  {0}", e.Message));
				}
			}
			else
				EndCheck(feedback, "SKIPPED");

			#endregion

			checkNumber++;

			#region Test "Consistency of the plugin module's capabilities..."

			StartCheck(feedback, checkNumber, "Consistency of the plugin module's capabilities...");

			// Capabilities belong to the config side only, so this check needs only cfg.
			if (cfg != null)
			{
				try
				{
					if (cfg.SupportsAboutBox != supportsAboutBox)
						throw new DBModuleItfException(String.Format(CultureInfo.InvariantCulture, "Mismatch between the real About box flag ({0}) and the cached flag ({1}).", cfg.SupportsAboutBox, supportsAboutBox));
					
					if (cfg.SupportsStepConfiguration != supportsStepConfig)
						throw new DBModuleItfException(String.Format(CultureInfo.InvariantCulture, "Mismatch between the real Step Configuration flag ({0}) and the cached flag ({1}).", cfg.SupportsStepConfiguration, supportsStepConfig));
					
					if (cfg.SupportsStaticConfiguration != supportsStaticConfig)
						throw new DBModuleItfException(String.Format(CultureInfo.InvariantCulture, "Mismatch between the real Static Configuration flag ({0}) and the cached flag ({1}).", cfg.SupportsStaticConfiguration, supportsStaticConfig));

					EndCheck(feedback, "OK");
				}
				catch(Exception e)
				{
					moduleOK = false;
					EndCheck(feedback, String.Format(CultureInfo.InvariantCulture, "FAILED.  {0}", e.Message));
				}
			}
			else
				EndCheck(feedback, "SKIPPED");

			#endregion

			#region Clean up...

			// Disposes only the instances created for the checks; any exception is swallowed so
			// the summary below is still set, and the loaded assemblies stay cached.
			try
			{
				if (cfg != null)  cfg.Dispose();
				if (rtm != null)  rtm.Dispose();
			}
			catch
			{
			}

			#endregion

			// The summary is generic; the specific failure reasons reach the caller only through
			// the feedback callback.
			if (!moduleOK)
				result = "There are problems with this plugin module, and it should not be used in any job until these problems are resolved.  To learn how to fix the problems, please consult the online Help.";
		}

		/// <summary>
		/// Sends start-check messages to the feedback delegate.
		/// </summary>
		private void StartCheck(CheckStatusFeedback feedback, int checkNumber, string activity)
		{
			// With no callback, nothing is stored; EndCheck returns early in the same case, so the
			// two stay in step.
			if (feedback == null)
				return;

			m_checkNumber = checkNumber;
			m_checkActivity = activity;

			// finished=false with an empty result marks the start of check checkNumber.
			feedback(checkNumber, activity, false, "");
		}

		/// <summary>
		/// Sends stop-check messages to the feedback delegate.
		/// </summary>
		private void EndCheck(CheckStatusFeedback feedback, string result)
		{
			if (feedback == null)
				return;

			// Depends on the preceding StartCheck, so each StartCheck must be followed by its
			// EndCheck before the next StartCheck.
			feedback(m_checkNumber, m_checkActivity, true, result);
		}

		#region Assembly management...

		/// <summary>
		/// Loads the assembly from the configuration DLL, if it's not already loaded.
		/// </summary>
		private Assembly LoadConfigAssembly()
		{
			// A cache hit returns at once, with no log entry.
			if (m_configAssembly != null)
				return m_configAssembly;

			try
			{
				try
				{
					// Paired with OnEndActivity in the finally block, which also runs when the
					// catch returns null.
					m_engineActivityLog.OnStartActivity("Loading Assembly");
					m_engineActivityLog.LogMessage(String.Format(CultureInfo.InvariantCulture, "File = '{0}'", m_configAssemblyFQP));

					m_configAssembly = Assembly.LoadFrom(m_configAssemblyFQP);

					m_engineActivityLog.LogMessage("Loaded assembly file successfully.");
				}
				catch(Exception e)
				{
					// Only the message is logged; the exception itself does not reach the caller.
					m_engineActivityLog.LogErrorMessage(String.Format(CultureInfo.InvariantCulture, "Failed to load.  {0}", e.Message));
					return null;
				}
			}
			finally
			{
				m_engineActivityLog.OnEndActivity();
			}

			//  In the case where both config and runtime refer to the same assembly,
			//  go ahead and initialize the runtime.

			if (String.Equals(m_configAssemblyFQP, m_runtimeAssemblyFQP, StringComparison.OrdinalIgnoreCase))
				m_runtimeAssembly = m_configAssembly;

			// The sharing test compares the path strings only: "C:\A\m.dll" and "c:\a\M.dll" share
			// one assembly, but a path that is spelled differently and resolves to the same file
			// does not.
			return m_configAssembly;
		}

		/// <summary>
		/// Loads the assembly from the runtime DLL, if it's not already loaded.
		/// </summary>
		private Assembly LoadRuntimeAssembly()
		{
			// Mirrors LoadConfigAssembly, with the runtime and config roles swapped.
			if (m_runtimeAssembly != null)
				return m_runtimeAssembly;

			try
			{
				try
				{
					m_engineActivityLog.OnStartActivity("Loading Assembly");
					m_engineActivityLog.LogMessage(String.Format(CultureInfo.InvariantCulture, "File = '{0}'", m_runtimeAssemblyFQP));

					m_runtimeAssembly = Assembly.LoadFrom(m_runtimeAssemblyFQP);

					m_engineActivityLog.LogMessage("Loaded assembly file successfully.");
				}
				catch(Exception e)
				{
					m_engineActivityLog.LogErrorMessage(String.Format(CultureInfo.InvariantCulture, "Failed to load.  {0}", e.Message));
					// m_runtimeAssembly stays null after a failure, so NewRuntimeInstance retries
					// the load on its next call.
					return null;
				}
			}
			finally
			{
				// Closes the activity on both success and failure.
				m_engineActivityLog.OnEndActivity();
			}

			//  In the case where both config and runtime refer to the same assembly,
			//  go ahead and initialize the config.

			if (String.Equals(m_runtimeAssemblyFQP, m_configAssemblyFQP, StringComparison.OrdinalIgnoreCase))
				m_configAssembly = m_runtimeAssembly;

			// When the two paths match, the config field now holds this same assembly, so a later
			// LoadConfigAssembly returns it from the cache.
			return m_runtimeAssembly;
		}
			
		#endregion
	}
}
