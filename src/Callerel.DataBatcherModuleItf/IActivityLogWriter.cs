namespace Callerel.DataBatcherModuleItf
{
	/// <summary>
	/// Used by a module to log messages in sub-activities that it performs.
	/// </summary>
	public interface IActivityLogWriter
	{
	
		/// <summary>
		/// Starts logging a sub-activity.
		/// </summary>
		/// <param name="activityName">
		/// The unqiue name of the activity.  This will be used by the
		/// build system to group log messages on a per-activity basis.
		/// </param>
		/// <remarks>
		/// This should be followed by a call to <see cref="OnEndActivity"/> to indicate that
		/// the activity has been completed.  The strings passed to <see cref="OnStartActivity"/>
		/// and <see cref="OnEndActivity"/> must be exact duplicates.
		/// </remarks>
		void OnStartActivity(string activityName);
		
		/// <summary>
		/// Ends the current sub-activity.
		/// </summary>
		void OnEndActivity();
		
		/// <summary>
		/// Logs a message.
		/// </summary>
		/// <param name="message">
		/// The message text.
		/// </param>
		void LogMessage(string message);
		
		/// <summary>
		/// Logs an error message.
		/// </summary>
		/// <param name="message">
		/// The message text.
		/// </param>
		void LogErrorMessage(string message);
	}
}
