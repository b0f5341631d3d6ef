using System;
using System.Xml;
using System.Globalization;
using System.IO;
using System.Text;
using Callerel.DataBatcherModuleItf;

namespace Callerel.FilesAndFolders
{
	/// <summary>
	/// Works as a step-module action: Creates the items specified in a FileSet.
	/// I.e., implements the "Create Files" action.
	/// </summary>
	internal class CreateAction : Action
	{
		/// <summary>
		/// Constructor.
		/// </summary>
		public CreateAction()
			: base()
		{
			m_sourceIncomingFileSet = true;
			m_sourceFileSet = new FileSet();
		}

		/// <summary>
		/// Gets the name of the action.
		/// </summary>
		public override string Name
		{
			get { return "Create Files"; }
		}

		/// <summary>
		/// Gets a string describing the object's preferences for this way of using the FilesAndFolders module.
		/// </summary>
		public override string Data
		{
			get
			{
				StringBuilder data = new StringBuilder();
				if (m_sourceIncomingFileSet)
				{
					data.Append("Files to create = files supplied by the previous step.");
				}
				else if (m_sourceFileSet.Count == 1)
				{
					data.Append("Files to create = 1 file item.");
				}
				else
				{
					data.Append(String.Format(CultureInfo.CurrentCulture, "Files to create = {0} file items.",
						m_sourceFileSet.Count));
				}
				return data.ToString();
			}
		}

		/// <summary>
		/// Gets or sets a value indicating whether to use the incoming FileSet as the source FileSet.
		/// </summary>
		public bool SourceIncomingFileSet
		{
			get { return m_sourceIncomingFileSet; }
			set { m_sourceIncomingFileSet = value; }
		}

		/// <summary>
		/// Gets or sets the D-B FileSet object that specifies the items to be created, to
		/// be used instead of the incoming FileSet.
		/// </summary>
		public FileSet SourceFileSet
		{
			get { return m_sourceFileSet; }
			set
			{
				if (value == null)
				{
					throw new FilesAndFoldersException("Property 'SourceFileSet' must not be set to null.");
				}
				m_sourceFileSet = value;
			}
		}

		/// <summary>
		/// Gets the preferences set from the options defined in the given 'create' XML element.
		/// </summary>
		/// <param name="create">An XML element that defines this flavor of action.</param>
		public override void Load(System.Xml.XmlElement create)
		{
			XmlNode node = create.SelectSingleNode("Source");
			XmlElement elemSource;
			if ((elemSource = node as XmlElement) == null)
			{
				throw new FilesAndFoldersException("The 'Source' XML element is missing.");
			}
			m_sourceIncomingFileSet = Helper.StringToBool(elemSource.GetAttribute("IncomingFileSet"));
			node = elemSource.SelectSingleNode("DataBatcherFileSet");
			XmlElement elemDBFileSet;
			if ((elemDBFileSet = node as XmlElement) == null)
			{
				m_sourceFileSet.Reset();
				return;
			}
			try
			{
				m_sourceFileSet.Load(elemDBFileSet.OuterXml);
			}
			catch (Exception ex)
			{
				throw new FilesAndFoldersException("Failed to load the source FileSet.  " + ex.Message);
			}
		}

		/// <summary>
		/// Writes this action's XML element into the given XML document.
		/// </summary>
		/// <param name="doc">The XML document to save this flavor of action into.</param>
		/// <param name="action">The XML 'action' element to save into.</param>
		public override void Save(System.Xml.XmlDocument doc, System.Xml.XmlElement action)
		{
			XmlElement elemCreate = doc.CreateElement("Create");
			action.AppendChild(elemCreate);
			XmlElement elemSource = doc.CreateElement("Source");
			elemCreate.AppendChild(elemSource);
			elemSource.InnerXml = m_sourceFileSet.SaveToXmlDoc().OuterXml;
			XmlAttribute attrIncomingFS = doc.CreateAttribute("IncomingFileSet");
			attrIncomingFS.Value = m_sourceIncomingFileSet.ToString();
			elemSource.Attributes.Append(attrIncomingFS);
		}

		/// <summary>
		/// Finds the specified text in our data -- including case-insensitive.
		/// </summary>
		/// <param name="searchText">Text to search for.</param>
		/// <returns>'True' if a match, 'false' if not.</returns>
		public override bool Find(string searchText)
		{
			if (this.Name.IndexOf(searchText, StringComparison.InvariantCultureIgnoreCase) >= 0) return true;
			if (this.Data.IndexOf(searchText, StringComparison.InvariantCultureIgnoreCase) >= 0) return true;
			foreach (FileSetItem item in m_sourceFileSet)
			{
				if (item.Pathname.IndexOf(searchText, StringComparison.OrdinalIgnoreCase) >= 0) return true;
			}
			return false;
		}

		/// <summary>
		/// Clones this action.
		/// </summary>
		/// <returns>A clone of this action.</returns>
		public override Action Clone()
		{
			CreateAction clone = new CreateAction();
			clone.m_sourceIncomingFileSet = this.m_sourceIncomingFileSet;
			clone.m_sourceFileSet = this.m_sourceFileSet.Clone();
			return clone;
		}

		/// <summary>
		/// Executes the specified action.
		/// </summary>
		public override void Execute(IModuleRuntimeServices services, FileSet incomingFS, FileSet outgoingFS)
		{
			FileSet fileSetToUse;
			if (m_sourceIncomingFileSet)
			{
				fileSetToUse = incomingFS;
			}
			else
			{
				fileSetToUse = m_sourceFileSet;
			}
			services.Progress("Creating files");
			services.StartLogActivity("Creating files");
			if (m_sourceIncomingFileSet)
			{
				services.LogMessage(String.Format(CultureInfo.InvariantCulture,
					"Source = incoming FileSet, containing {0} items.", fileSetToUse.Count));
			}
			else
			{
				services.LogMessage(String.Format(CultureInfo.InvariantCulture,
					"Source = in-step FileSet, containing {0} items.", fileSetToUse.Count));
			}
			if (fileSetToUse.Count == 0)
			{
				services.LogMessage("There are no items in source FileSet to be created.");
				services.EndLogActivity();
				return;
			}
			try
			{
				CreateNonExistentItemsInFileSet(fileSetToUse, outgoingFS, services);
			}
			finally
			{
				services.EndLogActivity();
			}
		}

		/// <summary>
		/// Creates the items of the given source FileSet that don't exist yet, and adds
		/// each newly-created item to the outgoing FileSet.
		/// </summary>
		private void CreateNonExistentItemsInFileSet(FileSet sourceFS, FileSet outgoingFS,
			IModuleRuntimeServices services)
		{
			for (int ix = 0; ix < sourceFS.Count; ++ix)
			{
				if (services.IsCancelledOrTerminated) return;
				FileSetItem fsItem = sourceFS[ix];
				services.StartLogActivity(String.Format(CultureInfo.InvariantCulture, "Item #{0}", ix + 1));
				services.LogMessage(String.Format(CultureInfo.InvariantCulture, "Pathname = '{0}'",
					(fsItem.Pathname.Length == 0) ? "<empty>" : fsItem.Pathname));
				try
				{
					FileSetItemStatusInfo statusInfo = fsItem.CheckStatus(services.WorkFolderPathname);
					string resolvedPathname = statusInfo.ResolvedPathname;
					if (resolvedPathname != fsItem.Pathname)
					{
						services.LogMessage(String.Format(CultureInfo.InvariantCulture,
							"Resolved the item's pathname to '{0}'.", resolvedPathname));
					}
					services.LogMessage("Status = " + statusInfo.StatusText);
					switch (statusInfo.Status)
					{
						case FileSetItemStatus.DoesntExist:
							if (fsItem.CreateAsFile)
							{
								try
								{
									Helper.CreateFolderForFile(resolvedPathname);
									File.Create(resolvedPathname).Close();
									services.LogMessage(String.Format(CultureInfo.InvariantCulture,
										"Created file '{0}'.", resolvedPathname));
									outgoingFS.Add(new FileSetItem(resolvedPathname, fsItem.CreateAsFile,
										fsItem.IncludeSubfolders));
									services.LogMessage("Newly-created file added to the step's outgoing FileSet.");
								}
								catch (Exception ex)
								{
									services.LogErrorMessage(String.Format(CultureInfo.InvariantCulture,
										"Failed to create file '{0}'.  {1}", resolvedPathname, ex.Message));
									if (services.TreatErrorsAsFatal)
									{
										services.TerminateJob();
										return;
									}
								}
							}
							else
							{
								try
								{
									Directory.CreateDirectory(resolvedPathname);
									services.LogMessage(String.Format(CultureInfo.InvariantCulture,
										"Created folder '{0}'.", resolvedPathname));
									outgoingFS.Add(new FileSetItem(resolvedPathname, fsItem.CreateAsFile,
										fsItem.IncludeSubfolders));
									services.LogMessage("Newly-created folder added to the step's outgoing FileSet.");
								}
								catch (Exception ex)
								{
									services.LogErrorMessage(String.Format(CultureInfo.InvariantCulture,
										"Failed to create folder '{0}'.  {1}", resolvedPathname, ex.Message));
									if (services.TreatErrorsAsFatal)
									{
										services.TerminateJob();
										return;
									}
								}
							}
							break;
						case FileSetItemStatus.File:
							services.LogMessage("This file already exists.");
							break;
						case FileSetItemStatus.Folder:
							services.LogMessage("This folder already exists.");
							break;
						default:
							services.LogMessage("Can't create the item; its status indicates why not.");
							break;
					}
				}
				finally
				{
					services.EndLogActivity();
				}
			}
		}

		private bool m_sourceIncomingFileSet;
		private FileSet m_sourceFileSet;
	}
}
