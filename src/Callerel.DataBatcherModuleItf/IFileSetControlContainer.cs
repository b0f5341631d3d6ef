using System.Windows.Forms;

namespace Callerel.DataBatcherModuleItf
{
	/// <summary>
	/// The file-set user-control container.
	/// </summary>
	public interface IFileSetControlContainer
	{
	
		/// <summary>
		///		Allows the container to perform some action when the items list is entered.
		///		For example, the container could change the status bar text.
		/// </summary>
		void OnItemsListEnter();
		
		/// <summary>
		///		Allows the container to perform some action when the items list is left.
		///		For example, the container could restore the status bar text.
		/// </summary>
		void OnItemsListLeave();

		/// <summary>
		///		Allows the container to take part when files are added to the items list.
		/// </summary>
		/// <param name="openFileDialog">
		///		The dialog used to select the files.
		/// </param>
		/// <returns>
		///		A value indicating the outcome of the request.
		/// </returns>
		bool OnAddFiles(OpenFileDialog openFileDialog);

		/// <summary>
		///		Allows the container to take part when a folder is added to the items list.
		/// </summary>
		/// <param name="folderBrowserDialog">
		///		The dialog used to select the folder.
		/// </param>
		/// <returns>
		///		A value indicating the outcome of the request.
		/// </returns>
		bool OnAddFolder(FolderBrowserDialog folderBrowserDialog);
	}
}
