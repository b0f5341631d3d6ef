namespace Callerel.FilesAndFolders
{
	/// <summary>
	/// How the new date/time of a touched file or folder is determined.
	/// </summary>
	internal enum FileTouchMode
	{
		/// <summary>
		/// The current date/time at runtime is used.
		/// </summary>
		SetCurrentDateTime,
		/// <summary>
		/// A specified date and/or time is used.
		/// </summary>
		SetSpecifiedDateTime,
		/// <summary>
		/// The previous date/time is changed by a given amount.
		/// </summary>
		ModifyCurrentDateTime
	}

	/// <summary>
	/// Per-file criteria for deciding whether the source is newer than
	/// the destination, and hence whether a copy or move operation should
	/// be done.
	/// </summary>
	internal enum OverwriteMode
	{
		/// <summary>
		/// The destination file will be silently overwritten.
		/// </summary>
		Always,
		/// <summary>
		/// The destination file will never be overwritten.
		/// </summary>
		Never,
		/// <summary>
		/// The destination file will be overwritten if the source is newer.
		/// </summary>
		IfLater
	}
}
