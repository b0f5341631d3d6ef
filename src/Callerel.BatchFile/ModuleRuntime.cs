using System;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Text.RegularExpressions;

using Callerel.DataBatcherModuleItf;

namespace Callerel.BatchFile {
   /// <summary>
   /// Runs one batch-job step: either launches an existing .bat/.cmd file or generates one from
   /// template text and launches it. The incoming FileSet is always passed through unchanged as the
   /// outgoing one.
   /// </summary>
   internal class ModuleRuntime : Module, IModuleRuntime, IModuleIdentity
   {
   #region Constructor and methods inherited from Module (and IModuleRuntime)

      public ModuleRuntime(
      )
      {
      }

      /// <summary>
      /// Stores the FileSet and Work Folder in fields before doing anything else, because the regex
      /// match evaluators used during substitution read them and take no other arguments.
      /// </summary>
      public FileSet ExecuteStep(
         string configXml,
         FileSet incomingFileSet,
         IModuleRuntimeServices services
      )
      {
         m_incomingFileSet  = incomingFileSet;
         m_workFolderPathname = services.WorkFolderPathname;

         ExecuteStepPrivate(configXml, services);

         // Returned unchanged on every path, including config errors, cancellation and termination
         // requests.
         return incomingFileSet;   // IModuleRuntime.ExecuteStep
      }
   #endregion

   #region IDisposable methods
      public void  Dispose(
      )
      {
      }
   #endregion

   #region Private methods
      /// <summary>
      /// Every failure is logged; TerminateJob is requested only when the job treats errors (or,
      /// for deletion, warnings) as fatal, otherwise the step just returns.
      /// </summary>
      private void  ExecuteStepPrivate(
         string                  configXml,
         IModuleRuntimeServices  services
      )
      {
         //  Don't forget, the module's incoming FileSet is the default outgoing FileSet.
         services.LogMessage("Outgoing FileSet = incoming FileSet.");

         //  If the configuration XML is empty, the module's defaults should be used.
         if (configXml.Length == 0)
            return;

         //  Load the configuration settings into a StepConfigSettings object.
         StepConfigSettings  stepConfigSettings  = new StepConfigSettings();
         // Load throws on malformed XML or a root element other than "BatchFile"; either is
         // reported as invalid configuration.
         try
         {
            stepConfigSettings.Load(configXml);
         }
         catch (Exception  ex)
         {
            services.LogErrorMessage("The configuration XML is invalid.  " + ex.Message);
            if (services.TreatErrorsAsFatal)
               services.TerminateJob();
            return;
         }

         // Cancellation is polled between stages only; a batch process that has already started is
         // not interrupted.
         if (services.IsCancelled)
            return;


         if (stepConfigSettings.RunSpecificBatchFile)
         {
            //
            //  Run a specific batch file.
            //
            services.StartLogActivity("Running a specified batch file");

            //  Get the pathname of the batch file to be run.

            string  batchFilePathnameToRun  = stepConfigSettings.BatchFilePathnameToRun;
            services.LogMessage(string.Format(CultureInfo.InvariantCulture,
               "Pathname = '{0}'", (batchFilePathnameToRun.Length == 0) ?
               "<empty>" : batchFilePathnameToRun));
            // An empty pathname is not an error: it is logged as a plain message and the step ends
            // quietly.
            if (batchFilePathnameToRun.Length == 0)
            {
               services.LogMessage("There is no batch file to run.");
               services.EndLogActivity();
               return;
            }

            //  Confirm that the pathname belongs to a file; check its status at
            //  the same time.

            try
            {
               // CheckStatus resolves a relative pathname against the Work Folder, so the resolved
               // pathname, not the configured one, is what gets checked and run.
               FileSetItem  fsi  = new FileSetItem(batchFilePathnameToRun);
               FileSetItemStatusInfo  fsisi  = fsi.CheckStatus(
                  services.WorkFolderPathname);
               string  resolvedBatchFilePathname  = fsisi.ResolvedPathname;
               if (resolvedBatchFilePathname != fsi.Pathname)
                  services.LogMessage(string.Format(CultureInfo.InvariantCulture,
                     "Resolved the pathname to '{0}'.", resolvedBatchFilePathname));
               services.LogMessage("Status = " + fsisi.StatusText);

               switch (fsisi.Status)
               {
               case FileSetItemStatus.File:
                  {
                     //  Confirm that the file has a .bat or .cmd extension.
                     string  extension  = Path.GetExtension
                        (resolvedBatchFilePathname).ToLowerInvariant();
                     // Only the lower-cased extension is compared, so ".BAT" and ".Cmd" are
                     // accepted too.
                     if (extension != ".bat" && extension != ".cmd")
                     {
                        services.LogErrorMessage(
                           "The file does not have a .bat or .cmd extension, and so can't be run.");
                        if (services.TreatErrorsAsFatal)
                           services.TerminateJob();
                        return;
                     }

                     //  Run the batch file.
                     if (services.IsCancelled)
                        return;
                     // A specified batch file is never auto-deleted; AutoDeleteTemplateFile
                     // applies only to generated files.
                     RunBatchFile(resolvedBatchFilePathname, false, services);
                     break;
                  }
               default:
                  {
                     services.LogErrorMessage("Can't run the batch file; its status indicates why not.");
                     if (services.TreatErrorsAsFatal)
                        services.TerminateJob();
                     break;
                  }
               }
            }
            catch (Exception  ex)
            {
               services.LogErrorMessage("An unexpected error occurred.  " + ex.Message);
               if (services.TreatErrorsAsFatal)
                  services.TerminateJob();
            }
            finally
            {
               services.EndLogActivity();
            }
         }
         else
         {
            //
            //  Write a batch file from a template, then run it.
            //
            services.StartLogActivity("Generating and running a templated batch file");
            try
            {
               //  Get the text that is to be written to the batch file
               //  (performing the appropriate substitutions).

               services.LogMessage("Getting the text that will be written to the batch file.");
               string  templateText = stepConfigSettings.TemplateText;
               // The early returns inside this try still run the finally block, so EndLogActivity
               // is always paired with StartLogActivity.
               if (templateText.Length == 0)
               {
                  services.LogMessage(
                     "There is no template, and so no batch file will be generated and run.");
                  return;
               }

               string  contents  = MakeSubstitutions(templateText, services);
               if (contents.Length == 0)
               {
                  services.LogMessage(
                     "After making substitutions, the contents of the batch file are empty, and so no batch file will be generated and run.");
                  return;
               }

               if (services.IsCancelled)
                  return;

               //  Get the pathname of the batch file to write to.

               services.LogMessage("Getting the pathname of the batch file to write to.");
               string  batchFilePathname  = stepConfigSettings.TemplateFilePathname;
               if (batchFilePathname.Length == 0)
               {
                  services.LogMessage(
                     "The filename will be chosen automatically, and the file will be stored in the job's Work Folder.");

                  //  Set the pathname to a filename within the Work Folder.

                  string  folder  = services.WorkFolderPathname;

                  //  Ensure that the Work Folder exists (create it if not).

                  services.LogMessage("Ensuring that the Work Folder exists.");
                  // The file name is a placeholder; only its folder matters, so this creates the
                  // Work Folder itself.
                  Helper.CreateFolderForFile(Path.Combine(folder, "file1.txt"));

                  //  Find an unused filename within the folder.

                  int  num  = 1;
                  string  candidate;

                  // Probes generated1.bat, generated2.bat, ... and takes the first name not on
                  // disk. The check is not atomic, so another writer could claim the same name
                  // before the file is written.
                  while (true)
                  {
                     candidate = Path.Combine(folder, string.Format(
                        CultureInfo.InvariantCulture, "generated{0}.bat", num));
                     if (!File.Exists(candidate))
                        break;
                     num++;
                  }

                  services.LogMessage("Batch file pathname = '" + candidate + "'.");
                  batchFilePathname = candidate;
               }
               else
               {
                  //  Get the pathname of the batch file to write to.  The pathname can
                  //  be relative or absolute; it will be resolved if it is relative.

                  services.LogMessage("Pathname = '" + batchFilePathname + "'.");

                  //  Confirm that the pathname has a .bat or .cmd filename extension.

                  string  extension  = Path.GetExtension(batchFilePathname).ToLowerInvariant();
                  if (extension != ".bat" && extension != ".cmd")
                  {
                     services.LogErrorMessage("The pathname does not have a .bat or .cmd " +
                        "extension, and so a batch file can't be generated and run.");
                     if (services.TreatErrorsAsFatal)
                        services.TerminateJob();
                     return;
                  }

                  //  Get the FileSetItem's status.

                  FileSetItem  fsi  = new FileSetItem(batchFilePathname);
                  FileSetItemStatusInfo  fsisi  = fsi.CheckStatus(
                     services.WorkFolderPathname);
                  string  resolvedBatchFilePathname  = fsisi.ResolvedPathname;
                  if (resolvedBatchFilePathname != fsi.Pathname)
                     services.LogMessage(string.Format(CultureInfo.InvariantCulture,
                        "Resolved the pathname to '{0}'.", resolvedBatchFilePathname));
                  services.LogMessage("Status = " + fsisi.StatusText);

                  //  Write to the file if its status allows it, as long as it has a .bat
                  //  or .cmd extension.
                  switch (fsisi.Status)
                  {
                  // An existing file will be overwritten; the read-only bit is cleared first,
                  // otherwise File.CreateText would fail.
                  case FileSetItemStatus.File:
                     {
                        //  Ensure that the file isn't read-only.

                        FileInfo  fi  = new FileInfo(resolvedBatchFilePathname);
                        if ((fi.Attributes & FileAttributes.ReadOnly) != 0)
                        {
                           services.LogMessage(
                              "Removing the read-only attribute so that the file can be written to.");
                           fi.Attributes &= ~FileAttributes.ReadOnly;
                        }
                        break;
                     }
                  // A missing file is fine as long as its folder can be created.
                  case FileSetItemStatus.DoesntExist:
                     {
                        //  Ensure that the folder exists (create it if not).

                        services.LogMessage("Ensuring that the file's folder exists.");
                        Helper.CreateFolderForFile(resolvedBatchFilePathname);
                        break;
                     }

                  default:
                     {
                        services.LogErrorMessage("Can't write to the batch file; its status indicates why not.");
                        if (services.TreatErrorsAsFatal)
                           services.TerminateJob();
                        return;
                     }
                  }

                  // From here on the resolved absolute pathname is used for writing, running and
                  // deleting.
                  batchFilePathname = resolvedBatchFilePathname;
               }

               //  Write out the generated batch file.
               if (services.IsCancelled)
                  return;

               services.LogMessage("Writing out the generated batch file.");
               StreamWriter  sw  = null;
               try
               {
                  // File.CreateText writes UTF-8 and truncates any existing file.
                  sw = File.CreateText(batchFilePathname);
                  sw.Write(contents);
               }
               catch (Exception  ex)
               {
                  services.LogErrorMessage("Failed to write to the batch file.  " + ex.Message);
                  if (services.TreatErrorsAsFatal)
                     services.TerminateJob();
                  return;
               }
               finally
               {
                  // Closing in finally releases the file handle even if Write throws, so the batch
                  // file is not held open when it is run.
                  if (sw != null)
                     sw.Close();
               }

               //  Run the generated batch file.
               if (services.IsCancelled)
                  return;
               // The generated file is deleted after the run only if AutoDeleteTemplateFile is
               // set; it is deleted even if the run fails.
               RunBatchFile(batchFilePathname, stepConfigSettings.AutoDeleteTemplateFile,
                  services);
            }
            catch (Exception  ex)
            {
               services.LogErrorMessage("An unexpected error occurred.  " + ex.Message);
               if (services.TreatErrorsAsFatal)
                  services.TerminateJob();
            }
            finally
            {
               services.EndLogActivity();
            }
         }
      }


      //  Method to run a batch file (blocking).

      private void  RunBatchFile(
         string                  fqp,
         bool                    autoDelete,
         IModuleRuntimeServices  services
      )
      {
         services.LogMessage("Executing the batch file.");

         //  The batch file's pathname may contain spaces.  When passed to the Process
         //  object's StartInfo.FileName property, the pathname seems to need to be
         //  enclosed in quotes in order to run properly.  We enclose the pathname in
         //  quotes only if the pathname contains a space, just to be safe (regular
         //  file pathnames aren't allowed to contain double quotes or *).

         string  modifiedFqp  = fqp;
         // Quotes are added only when the path contains a space, e.g. C:\My Jobs\a.bat becomes
         // "C:\My Jobs\a.bat".
         if (modifiedFqp.IndexOf(' ') >= 0)
            modifiedFqp = string.Format(CultureInfo.InvariantCulture,
               "\"{0}\"", modifiedFqp);

         //  Create the Process object that will create the process that will make the
         //  DOS window to run the batch file.  By default, it will use the system's
         //  default DOS window's color scheme for the DOS window and will make the
         //  window visible.

         Process  proc  = new Process();
         proc.StartInfo.FileName = modifiedFqp;

         //  Start the process and wait for it to exit.  Whenever we exit the batch
         //  process, delete the batch file if A.D.T.F. is true.

         try
         {
            proc.Start();
            // Blocks the step with no timeout until the batch process exits; its exit code is not
            // checked.
            proc.WaitForExit();
            services.LogMessage("The batch file process exited.");
         }
         catch (Exception  ex)
         {
            services.LogErrorMessage("An error occurred while running, or attempting to " +
               "run, the batch file.  " + ex.Message);
            if (services.TreatErrorsAsFatal)
               services.TerminateJob();
         }
         finally
         {
            proc.Dispose();
            if (autoDelete)
            {
               try
               {
                  services.LogMessage("Deleting the batch file.");
                  // Uses the unquoted pathname; the quoted form was only for launching.
                  File.Delete(fqp);
               }
               catch (Exception  ex)
               {
                  services.LogWarningMessage("Failed to delete the batch file.  " + ex.Message);
                  // A failed deletion is only a warning, and it ends the job only when warnings
                  // are fatal.
                  if (services.TreatWarningsAsFatal)
                     services.TerminateJob();
               }
            }
         }
      }


      //  Method to make substitutions in the template text before writing it out to
      //  the batch file.

      private string  MakeSubstitutions(
         string                  templateText,
         IModuleRuntimeServices  services
      )
      {
         // Placeholders are plain text tokens replaced in a fixed order. For the _fb_WorkFolder_
         // placeholder, the Work Folder text is inserted as is, not quoted.
         string  retVal  = templateText;
         retVal = retVal.Replace("_fb_WorkFolder_", services.WorkFolderPathname);
         retVal = retVal.Replace("_fb_ErrorsAreFatal_", services.TreatErrorsAsFatal ? "1" : "0");
         retVal = retVal.Replace("_fb_WarningsAreFatal_", services.TreatWarningsAsFatal ? "1" : "0");
         retVal = retVal.Replace("_fb_NumFileItems_",
            m_incomingFileSet.Count.ToString(CultureInfo.InvariantCulture));

         // Item numbers are 1-based with no leading zero. For example, _fb_FileItem_Path_2_
         // becomes the resolved pathname of the second FileSet item.
         Regex  r  = new Regex("_fb_FileItem_Path_[1-9]+[0-9]*_");
         retVal = r.Replace(retVal, new MatchEvaluator(MatchEvalPath));

         r = new Regex("_fb_FileItem_File_[1-9]+[0-9]*_");
         retVal = r.Replace(retVal, new MatchEvaluator(MatchEvalFile));

         r = new Regex("_fb_FileItem_Subs_[1-9]+[0-9]*_");
         retVal = r.Replace(retVal, new MatchEvaluator(MatchEvalSubs));

         return retVal;
      }


      private string  MatchEvalPath(
         Match  match
      )
      {
         try
         {
            string[]  splitMatch  = match.Value.Split('_');
            // Splitting "_fb_FileItem_Path_12_" on '_' gives "", "fb", "FileItem", "Path", "12",
            // "", so element 4 holds the 1-based number, and 12 becomes index 11.
            int  fsIndex  = Convert.ToInt32(splitMatch[4], CultureInfo.InvariantCulture) - 1;
            // An item number past the end of the FileSet is replaced with an empty string, not
            // reported as an error.
            if (fsIndex >= m_incomingFileSet.Count)
               return "";     // The user specified a non-existent FileSet ID.
            FileSetItemStatusInfo  fsisi  = m_incomingFileSet[fsIndex].CheckStatus(
               m_workFolderPathname);
            return fsisi.ResolvedPathname;
         }
         catch
         {
            // Any exception, including an int32 overflow from a very long number, also yields an
            // empty string.
            return "";     // Should never happen (the user pasted the wrong text).
         }
      }


      private string  MatchEvalFile(
         Match  match
      )
      {
         try
         {
            string[]  splitMatch  = match.Value.Split('_');
            int  fsIndex  = Convert.ToInt32(splitMatch[4], CultureInfo.InvariantCulture) - 1;
            if (fsIndex >= m_incomingFileSet.Count)
               return "";     // The user specified a non-existent FileSet ID.
            // Substituted as "1" or "0" so batch code can test the value with a plain string
            // comparison.
            return (m_incomingFileSet[fsIndex].CreateAsFile ? "1" : "0");
         }
         catch
         {
            return "";     // Should never happen (the user pasted the wrong text).
         }
      }


      private string  MatchEvalSubs(
         Match  match
      )
      {
         try
         {
            string[]  splitMatch  = match.Value.Split('_');
            int  fsIndex  = Convert.ToInt32(splitMatch[4], CultureInfo.InvariantCulture) - 1;
            if (fsIndex >= m_incomingFileSet.Count)
               return "";     // The user specified a non-existent FileSet ID.
            return (m_incomingFileSet[fsIndex].IncludeSubfolders ? "1" : "0");
         }
         catch
         {
            return "";     // Should never happen (the user pasted the wrong text).
         }
      }
   #endregion

   #region Private data members
      private FileSet  m_incomingFileSet;
      private string  m_workFolderPathname;
   #endregion
   }
}
