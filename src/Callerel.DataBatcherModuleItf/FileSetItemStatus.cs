using System;

namespace Callerel.DataBatcherModuleItf
{
	/// <summary>
	///		The set of possible states of a file-set item.
	/// </summary>
	[Serializable]
	public enum FileSetItemStatus
	{

		/// <summary>
		///		The status is not known.
		/// </summary>
		Unknown,
		
		/// <summary>
		///		The path refers to a file.
		/// </summary>
		File,

		/// <summary>
		///		The path refers to a folder.
		/// </summary>
		Folder,

		/// <summary>
		///		The pathname has passed all initial tests but it does not exist
		///		on the file system.
		/// </summary>
		DoesntExist,

		/// <summary>
		///		The pathname is empty.
		/// </summary>
		Empty,
		
		/// <summary>
		///		The pathname contains a wildcard character, e.g. *
		/// </summary>
		WildcardSpec,

		/// <summary>
		///		The pathname has syntax errors or is a device pathname.
		/// </summary>
		Invalid,

		/// <summary>
		///		The pathname has passed most initial tests but is not rooted at
		///		a drive letter (i.e. a relative pathname).
		/// </summary>
		RelativePathname,
	
		/// <summary>
		///		The status could not be obtained due to a security error.
		/// </summary>
		SecurityError,

		/// <summary>
		///		The pathname is too long.
		/// </summary>
		TooLong,

		/// <summary>
		///		The status could not be obtained due to an access-denied error.
		/// </summary>
		AccessDenied,

		/// <summary>
		///		The status could not be obtained due to an unknown error.
		/// </summary>
		Failed,
	}
}
