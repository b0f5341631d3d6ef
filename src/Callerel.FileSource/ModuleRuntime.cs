/*
 * Picks the file set a step passes on, based on a source chosen in the step's configuration XML.
 * The XML is loaded into Sources. Any load failure logs a fatal error, terminates the job and
 * returns null. An in-step FileSet is returned as it is, and a FileSet file pathname is resolved
 * and loaded from disk. Any other source yields null, and the incoming file set is never read.
 */
using Callerel.DataBatcherModuleItf;
using System;
using System.Globalization;
using System.Windows.Forms ;

namespace Callerel.FileSource {
	internal class ModuleRuntime : Module,
	IModuleRuntime, IModuleIdentity {

		public ModuleRuntime() : base() {
		}
		
		public FileSet ExecuteStep(string configXml, FileSet incomingFileSet, IModuleRuntimeServices services) {
			Sources sources;
			int count;
			Source source;
			FileSet containedFileSet;
			string pathname;
			string resolvedPathname;
			
			sources = new Sources();
			try {
				// Load returns how many items failed to load, and a nonzero count is thrown so the
				// catch below treats it like malformed XML.
				count = sources.Load(configXml);
				if (count > 0) {
					throw new FileSourceException(string.Format(CultureInfo.InvariantCulture,
						"{0} item(s) could not be loaded.", count.ToString (CultureInfo.InvariantCulture)));
				}
			}
			catch (Exception exception) {
				services.LogFatalErrorMessage("The configuration XML is invalid.  " + exception.Message);
				services.TerminateJob();
				return null;
			}
			// Checked after loading, so a cancelled job returns no files and logs no source.
			if (services.IsCancelled) {
				return null;
			}
			source = sources.SelectedSource;
			if (source is ContainedFileSetSource) {
				containedFileSet = (source as ContainedFileSetSource).FileSet;
				services.LogMessage(string.Format(CultureInfo.InvariantCulture,
					"Source of files = an in-step FileSet containing {0} items.", containedFileSet.Count.ToString (CultureInfo.InvariantCulture)));
				return containedFileSet;
			}
			if (source is FileSetFileSource) {
				pathname = (source as FileSetFileSource).Pathname;
				services.LogMessage("Source of files = FileSet file '" + ((pathname.Length == 0) ? "<empty>" : pathname) + "'.");
				// An empty pathname yields no file set but, unlike the failures below, does not
				// terminate the job.
				if (pathname.Length == 0) {
					return null;
				}
				try {
					resolvedPathname = Helper.ResolveSpecialOrRelativePathname(pathname, services);
				}
				catch (Exception exception) {
					services.LogFatalErrorMessage("The FileSet file's pathname is invalid.  " + exception.Message);
					services.TerminateJob();
					return null;
				}
				// The resolved path is logged only when resolution changed it.
				if (resolvedPathname != pathname) {
					services.LogMessage("Resolved the FileSet file pathname to '" + resolvedPathname + "'.");
				}
				containedFileSet = new FileSet();
				try {
					containedFileSet.LoadFromFile(resolvedPathname);
					services.LogMessage(string.Format(CultureInfo.InvariantCulture, "Loaded a FileSet containing {0} items from the file.", containedFileSet.Count.ToString(CultureInfo.InvariantCulture)));
				}
				catch (Exception exception) {
					services.LogFatalErrorMessage("Failed to load the FileSet file.  " + exception.Message);
					services.TerminateJob();
					return null;
				}
				return containedFileSet;
			}
			// Reached when the selected source is neither kind, including when it is null.
			services.LogMessage("Source of files = an in-step FileSet containing 0 items.");
			return null;
		}
		public void Dispose() {
		}
	}
}
