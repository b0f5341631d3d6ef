using System;

namespace Callerel.DataBatcherModuleItf
{

	/// <summary>
	/// Provides services specific to module execution (engine-side).
	/// </summary>
	/// <seealso cref="IModuleCommonServices"/>
	public interface IModuleRuntimeServices : IModuleCommonServices
	{

		#region Properties

		/// <summary>
		///		Gets a value indicating whether the current build has been cancelled.
		/// </summary>
		/// <value>
		///		A value indicating whether the current build has been cancelled.
		/// </value>
		bool IsCancelled
		{
			// Modules running long loops should poll this and stop early, because a cancelled
			// build is treated as failed.
			get;
		}

		/// <summary>
		///		Gets a value indicating whether the current build has been terminated.
		///		A terminated build is stopped but regarded as successful, whereas a
		///		cancelled build is regarded as failed.
		/// </summary>
		/// <value>
		///		A value indicating whether the current build has been terminated.
		/// </value>
		bool IsTerminated
		{
			// Terminated is the successful way to stop; check it separately from IsCancelled when
			// the outcome matters.
			get;
		}

		/// <summary>
		///		Gets a value indicating whether the current build has been cancelled or terminated.
		///		This is a convenience property that performs a logical or of IsCancelled and IsTerminated.
		/// </summary>
		/// <value>
		///		A value indicating whether the current build has been cancelled or terminated.
		/// </value>
		bool IsCancelledOrTerminated
		{
			get;
		}
		
		/// <summary>
		///		Gets the default work-folder.  The value is the default-work-folder
		///		setting of the build engine.  If the build engine is in single-configuration
		///		mode, this is the current work-folder.
		/// </summary>
		/// <value>
		///		The default work-folder, as specified by the build engine.
		/// </value>
		string WorkFolderPathname
		{
			// Relative pathnames in step configurations are resolved against this folder by
			// Helper.ResolveSpecialOrRelativePathname.
			get;
		}
		
		/// <summary>
		///		Gets a value indicating whether the current build will treat errors as fatal.
		/// </summary>
		/// <value>
		///		A value indicating whether the current build will treat errors as fatal.
		/// </value>
		bool TreatErrorsAsFatal
		{
			// When true, an error logged by the module is expected to end the build, so a module
			// should not carry on as if it had only logged a note.
			get;
		}

		/// <summary>
		///		Gets a value indicating whether the current build will treat warnings as fatal.
		/// </summary>
		/// <value>
		///		A value indicating whether the current build will treat warnings as fatal.
		/// </value>
		bool TreatWarningsAsFatal
		{
			get;
		}

		#endregion Properties
	
		#region Methods

		/// <summary>
		/// Terminates the job.  This is different from cancelling in that it doesn't
		/// signal an error status.  This method can be called by modules that have
		/// to stop execution under certain conditions, without treating the experience
		/// as an exception that should be generated only if the engine is asked to
		/// cancel.
		/// </summary>
		/// <remarks>
		/// Terminating the job does not immediately stop engine execution.  Instead, it
		/// signals to the engine to stop executing at the next opportunity, i.e. after
		/// the current module step has completed execution.
		/// </remarks>
		void TerminateJob();
	
		/// <summary>
		///		Logs a message.
		/// </summary>
		/// <param name="message">
		///		The message text.
		/// </param>
		void LogMessage(string message);
		
		/// <summary>
		///		Logs a warning message.
		/// </summary>
		/// <param name="message">
		///		The message text.
		/// </param>
		void LogWarningMessage(string message);
		
		/// <summary>
		///		Logs an error message.
		/// </summary>
		/// <param name="message">
		///		The message text.
		/// </param>
		void LogErrorMessage(string message);
		
		/// <summary>
		///		Logs a fatal error message.
		/// </summary>
		/// <param name="message">
		///		The message text.
		/// </param>
		void LogFatalErrorMessage(string message);

		/// <summary>
		///		Starts logging an activity.
		/// </summary>
		/// <param name="name">
		///		The unqiue name of the activity.  This will be used by the
		///		build system to group log messages on a per-activity basis.
		/// </param>
		/// <remarks>
		///		This should be followed by a call to <see cref="EndLogActivity"/> to indicate that
		///		the activity has been completed.  The strings passed to <see cref="StartLogActivity"/>
		///		and <see cref="EndLogActivity"/> must be exact duplicates.
		/// </remarks>
		void StartLogActivity(string name);
		
		/// <summary>
		///		Ends the current log activity that was begun with a call to StartLogActivity.
		/// </summary>
		void EndLogActivity();
		
		/// <summary>
		///		Notifies that build system's UI of the current build progress.
		/// </summary>
		/// <param name="task">
		///		Text describing the current task.
		/// </param>
		/// <param name="percentageComplete">
		///		Percentage (0-100) of module execution that is complete.
		/// </param>
		void Progress(string task, int percentageComplete);

		/// <summary>
		///		Notifies that build system's UI of the current build progress.
		///		This old signature is retained for backwards compatibility:
		///		extensions built with an earlier version of the SDK (i.e. in
		///		which Progress does not accept two parameters) will call this
		///		method.
		/// </summary>
		/// <param name="task">
		///		Text describing the current task.
		/// </param>
		void Progress(string task);
	
		/// <summary>
		///		Notifies that build system's UI of the current build progress.
		///		This old signature is retained for backwards compatibility:
		///		extensions built with an earlier version of the SDK (i.e. in
		///		which Progress does not accept two parameters) will call this
		///		method.
		/// </summary>
		/// <param name="percentageComplete">
		///		Percentage (0-100) of module execution that is complete.
		/// </param>
		void Progress(int percentageComplete);
		
		#endregion Methods
	}
}
