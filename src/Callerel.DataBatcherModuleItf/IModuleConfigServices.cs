/*
 * Defines the designer-side services given to a module during configuration, adding display-name,
 * message, error, file-display and help-page calls to the shared common services.
 */
namespace Callerel.DataBatcherModuleItf {
  /// <summary>
  /// Provides services specific to module configuration (designer-side).
  /// </summary>
  public interface IModuleConfigServices : IModuleCommonServices {
    string AppDisplayName {
      get;
    }

    /// <summary>
    /// Message and error calls each come as a pair, with and without an explicit caption.
    /// </summary>
    void ShowMessage(string message);
    void ShowMessage(string message, string caption);

    void ShowErrorMessage(string errorMessage);
    void ShowErrorMessage(string errorMessage, string caption);

    void DisplayFile(string filename, bool quoted);

    void ShowBuiltInHelpPage(string pageId);
  }
}
