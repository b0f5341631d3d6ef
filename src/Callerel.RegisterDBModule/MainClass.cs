/*
 * Registers or unregisters a plugin module in the Plugin Modules List file used by DataBatcher.
 * Main first calls ReadArgs, which fills the static fields; everything after that point reads
 * those fields. Main then checks that the DataBatcher files sit beside this executable and gets
 * the list file's path from DataBatcher's config. It backs up and loads the list, then installs or
 * uninstalls and saves the list. Every outcome writes a version banner and a message, and Main
 * returns 0 for success or 1 for failure.
 */
using System;
using System.IO;
using System.Reflection;
using System.Text;
using System.Xml;
using System.Globalization;
using System.Security;
using System.Runtime.InteropServices;
using System.Threading;

namespace Callerel.RegisterDBModule
{
	/// <summary>
	/// RegisterDBModule's main class.
	/// </summary>
	class MainClass
	{
		#region Private Fields

		/// <summary>
		/// Used only by WriteCopyrightMessage, which appends ".exe" to form the banner's program
		/// name.
		/// </summary>
		private const string m_applicationName = "RegisterDBModule";

		/// <summary>
		/// Action to perform.
		/// </summary>
		private static Action m_action = Action.DoNothing;

		/// <summary>
		/// Identifier of component to uninstall.
		/// </summary>
		private static Guid m_moduleId;

		/// <summary>
		/// Version number of component to uninstall.
		/// </summary>
		private static Version m_moduleVersion = null;
		
		/// <summary>
		/// Whether a component ID has been specified.
		/// </summary>
		private static bool m_gotModuleId = false;
		
		/// <summary>
		/// Configuration assembly pathname.
		/// </summary>
		private static string m_configPathname = null;
		
		/// <summary>
		/// Configuration type name.
		/// </summary>
		private static string m_configTypeName = null;
		
		/// <summary>
		/// Runtime assembly pathname.
		/// </summary>
		private static string m_runtimePathname = null;
		
		/// <summary>
		/// Runtime type name.
		/// </summary>
		private static string m_runtimeTypeName = null;

		/// <summary>
		/// Rather than aborting if the Plugin Modules List file can't
		/// be read, ignore the error and write out a new file.
		/// </summary>
		private static bool m_ignorePluginModulesListReadErrors = false;

		/// <summary>
		/// Whether or not to remove earlier versions when a plugin module
		/// is installed.
		/// </summary>
		private static bool m_removeEarlierVersionsOnInstall = false;

		/// <summary>
		/// Whether or not to install a plugin module if a later version
		/// is already installed.
		/// </summary>
		private static bool m_noInstallIfLaterVersion = false;

		/// <summary>
		/// Whether or not to store relative pathnames in the Plugin Modules
		/// List file.
		/// </summary>
		private static bool m_storeRelativePathnames = false;

		#endregion


		/// <summary>
		/// Main entry point.
		/// </summary>
		/// <param name="args">Array of arguments.</param>
		/// <returns>0 = no error.  >0 indicates failure.</returns>
		[STAThread]
		static int Main(string[] args)
		{
			// Culture-sensitive formatting and comparisons that don't name a culture then behave
			// the same whatever the user's locale is.
			Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture;

			// Catches anything the inner handlers let through, for example from PluginModuleList
			// or Clear, and turns it into exit code 1 with a message.
			try
			{
				// Write copyright message and usage

				if ((args == null) || (args.Length == 0) || (args[0] == "/?"))
				{
					// "/?" only works as the first argument, because this check runs before
					// ReadArgs. In any other position ReadArgs rejects it as unrecognised.
					WriteUsageText();
					return 0;
				}


				// Read args

				try
				{
					// ReadArgs throws on any unknown, duplicate or missing argument. So once it
					// returns, an action is set and every field that action needs is non-null.
					ReadArgs(args);
				}
				catch (Exception ex)
				{
					WriteErrorMessage("Invalid command-line arguments.  " + ex.Message);
					return 1;
				}


				// Check runtime environment

				string folder = "";
				try
				{
					// Only SecurityException gets its own message here; other failures reach the
					// outer catch. This folder is also used to resolve the list's relative path
					// and relative assembly paths.
					folder = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
				}
				catch (SecurityException ex)
				{
					WriteErrorMessage("Failed to get the folder in which RegisterDBModule.exe lives.  " + 
						ex.Message + "\r\nPlease run this program as an administrator.");
					return 1;
				}

				// The code checks only that these three files exist. The config file is the only
				// one it reads.
				string batcherExePathname = Path.Combine(folder, "DataBatcher.exe");
				string batcherConfigPathname = Path.Combine(folder, "DataBatcher.exe.config");
				string batcherModuleItfPathname = Path.Combine(folder, "DataBatcherModuleItf.dll");

				if (!File.Exists(batcherExePathname))
				{
					WriteErrorMessage("Failed to find file 'DataBatcher.exe' in RegisterDBModule's current directory.");
					return 1;
				}
				if (!File.Exists(batcherConfigPathname))
				{
					WriteErrorMessage("Failed to find file 'DataBatcher.exe.config' in RegisterDBModule's current directory.");
					return 1;
				}
				if (!File.Exists(batcherModuleItfPathname))
				{
					WriteErrorMessage("Failed to find file 'DataBatcherModuleItf.dll' in RegisterDBModule's current directory.");
					return 1;
				}


				// Read DataBatcher config file

				XmlDocument batcherConfigDoc = new XmlDocument();
				try
				{
					batcherConfigDoc.Load(batcherConfigPathname);
				}
				catch (Exception ex)
				{
					WriteErrorMessage("Failed to read file '" + batcherConfigPathname + "'.\r\n" + ex.Message);
					return 1;
				}

				// Selects the first element such as add key="PluginModulesListFile"
				// value="Modules.xml" under configuration/appSettings. SelectSingleNode gives null
				// when no element matches, and the 'as' cast also gives null, so one null check
				// covers both.
				XmlNode node = batcherConfigDoc.SelectSingleNode("configuration/appSettings/add[@key=\"PluginModulesListFile\"]");
				XmlElement e = node as XmlElement;
				if (e == null)
				{
					WriteErrorMessage("Failed to find the key/value pair that specifies the location of the Plugin Modules List file, in file '" + batcherConfigPathname + "'.");
					return 1;
				}

				// GetAttribute returns an empty string when the value attribute is missing, so the
				// length check covers both a missing and an empty value.
				string pluginModulesListPathname = e.GetAttribute("value");
				if (pluginModulesListPathname.Length == 0)
				{
					WriteErrorMessage("File '" + batcherConfigPathname + "' doesn't contain the location of the Plugin Modules List file.");
					return 1;
				}

				try
				{
					// A relative value is resolved against the executable's folder, not the
					// current directory. For example, folder C:\App with value ..\Data\List.xml
					// gives C:\Data\List.xml.
					if (Path.IsPathRooted(pluginModulesListPathname) == false)
					{
						// Relative pathname - resolve using folder in which executable resides
						pluginModulesListPathname = Path.GetFullPath(Path.Combine(folder, pluginModulesListPathname));
					}
				}
				catch (ArgumentException)
				{
					WriteErrorMessage("The Plugin Modules List file pathname '" + pluginModulesListPathname + "' contains invalid characters.");
					return 1;
				}

				// Stays empty when the file is missing under /i. An install then writes a new file
				// holding just the new module.
				PluginModuleList moduleList = new PluginModuleList();

				// Without /i, a missing file aborts. With /i, the run goes on with an empty list;
				// an uninstall then finds nothing to remove and writes no file.
				if (!File.Exists(pluginModulesListPathname))
				{
					if (m_ignorePluginModulesListReadErrors == false)
					{
						WriteErrorMessage("The Plugin Modules List file '" + pluginModulesListPathname + "' doesn't exist.");
						return 1;
					}
				}
				else
				{
					//
					// Backup existing file (just in case)
					//
					try
					{
						// Taken before any change, so the .bak holds the list as it was before
						// this run. Any earlier .bak is overwritten, and a failed copy is ignored
						// so the run continues.
						File.Copy(pluginModulesListPathname, pluginModulesListPathname + ".bak", true);
					}
					catch
					{
					}

					try
					{
						// The /i flag is passed to Load as well. If Load still throws under /i,
						// Clear drops any partly loaded entries, so the saved file is rebuilt only
						// from what this run adds.
						moduleList.Load(pluginModulesListPathname, m_ignorePluginModulesListReadErrors);
					}
					catch (Exception ex)
					{
						if (m_ignorePluginModulesListReadErrors == false)
						{
							WriteErrorMessage("Failed to load file '" + pluginModulesListPathname + "'.\r\n" + ex.Message);
							return 1;
						}
						else
						{
							moduleList.Clear();
						}
					}
				}


				// Perform action

				switch (m_action)
				{
					case Action.InstallModule:
					{
						// Install module

						try
						{
							// Any exception from here to the end of this case, apart from the Save
							// failure handled separately below, gives the "Failed to install"
							// message and exit code 1.
							PluginModule newModule = PluginModule.Load(m_configPathname, m_configTypeName, m_runtimePathname, m_runtimeTypeName, folder);

							// With /r, each assembly path is rewritten relative to the
							// executable's folder. A path is left absolute when PathRelativePathTo
							// doesn't return 1.
							if (m_storeRelativePathnames)
							{
								// Convert assembly pathnames into relative pathnames
								// (from a directory to a normal file, whose attributes are 0)

								StringBuilder sb = new StringBuilder(260);
                                
								// The "from" path is flagged as a directory and the "to" path has
								// attributes 0, meaning a file. For example, folder C:\App and
								// C:\App\Mods\A.dll give .\Mods\A.dll. The builder holds 260
								// characters because that is the buffer size given to the API.
								int result = PathRelativePathTo(sb, folder, (uint)FileAttributes.Directory, newModule.ConfigAssemblyPath, 0u);
								if (result == 1)
								{
									string relPathname = sb.ToString();
									// Strips a leading ".\" so that .\Mods\A.dll is stored as
									// Mods\A.dll. The length check keeps a bare ".\" unchanged.
									if (relPathname.StartsWith(".\\") && (relPathname.Length > 2))
									{
										relPathname = relPathname.Substring(2);
									}
									newModule.ConfigAssemblyPath = relPathname;
								}
                                
								// A fresh buffer is used so the runtime path isn't read back with
								// leftovers from the config path's result.
								sb = new StringBuilder(260);
                                
								result = PathRelativePathTo(sb, folder, (uint)FileAttributes.Directory, newModule.RuntimeAssemblyPath, 0u);
								if (result == 1)
								{
									string relPathname = sb.ToString();
									if (relPathname.StartsWith(".\\") && (relPathname.Length > 2))
									{
										relPathname = relPathname.Substring(2);
									}
									newModule.RuntimeAssemblyPath = relPathname;
								}
							}

							// With an empty list, the later-version check, the removal and /e are
							// all skipped, because there is nothing to compare against.
							if (moduleList.Count == 0)
							{
								moduleList.Add(newModule);
							}
							else
							{
								// Under /l, any entry with the same Id and a greater version stops
								// the install. It returns 0 without saving, so the list file stays
								// as it was.
								if (m_noInstallIfLaterVersion)
								{
									foreach (PluginModule module in moduleList)
									{
										if ((module.Id == newModule.Id) && (module.VersionNumber > newModule.VersionNumber))
										{
											WriteMessage("The plugin module wasn't installed because a later version is already installed.");
											return 0;
										}
									}
								}

								// Remove then add it - ensures that if the module is already
								// installed the record gets updated

								moduleList.RemoveModule(newModule.Id, newModule.VersionNumber);
								moduleList.Add(newModule);

								if (m_removeEarlierVersionsOnInstall)
								{
									// Runs after the Add, using the new module's Id and version,
									// so the entry just added is what earlier entries are compared
									// against.
									moduleList.RemoveEarlierModules(newModule.Id, newModule.VersionNumber);
								}
							}

							// Sorting before every install save makes the file's order follow
							// PluginModuleList's ordering rather than the order entries were
							// added.
							moduleList.Sort();

							try
							{
								// A save failure is caught here with its own message, so it
								// returns 1 before the broader install catch below can see it.
								moduleList.Save(pluginModulesListPathname);
								WriteMessage("Successfully installed the plugin module.");
							}
							catch (Exception ex)
							{
								WriteErrorMessage("Failed to save the Plugin Modules List file.\r\n" + ex.Message);
								return 1;
							}
							
							return 0;
						}
						catch (Exception ex)
						{
							WriteErrorMessage("Failed to install the specified plugin module.\r\n" + ex.Message);
							return 1;
						}
					}

					case Action.UninstallModule:
					{
						// Uninstall module

						try
						{
							// m_moduleVersion is null when no moduleVersion= argument was given,
							// and it is passed to RemoveModule unchanged. RemoveModule's return
							// value is the count used below.
							int count = moduleList.RemoveModule(m_moduleId, m_moduleVersion);

							// When nothing was removed, the file isn't rewritten and the exit code
							// is still 0.
							if (count == 0)
							{
								WriteMessage("No instances of the specified plugin module were uninstalled.");
							}
							else
							{
								try
								{
									moduleList.Save(pluginModulesListPathname);
									// The plural follows the count: 1 gives "1 instance", 3 gives
									// "3 instances".
									WriteMessage("Successfully uninstalled " + 
										count.ToString(CultureInfo.InvariantCulture) + 
										" instance" + ((count > 1) ? "s" : "") +
										" of the specified plugin module.");
								}
								catch (Exception ex)
								{
									WriteErrorMessage("Failed to save the Plugin Modules List file.\r\n" + ex.Message);
									return 1;
								}
							}
						}
						catch (Exception ex)
						{
							WriteErrorMessage("Failed to uninstall the plugin module.\r\n" + ex.Message);
							return 1;
						}
						
						return 0;
					}

					default:
					{
						// Do nothing

						WriteMessage("No action was taken.");
						return 0;
					}
				}
			}
			catch (Exception ex)
			{
				WriteErrorMessage("An unexpected error occurred.\r\n" + ex.Message);
				return 1;
			}
		}


		/// <summary>
		/// Read commands-line args.
		/// </summary>
		/// <param name="args">Command-line args.</param>
		private static void ReadArgs(string[] args)
		{
			// Each argument is tested against the prefixes in order, case-insensitively, and
			// "continue" stops at the first match. Null or empty entries are skipped.
			foreach (string arg in args)
			{
				if ((arg == null) || (arg.Length == 0))
				{
					continue;
				}

				int len = "action=".Length;

				// Length must be greater than the prefix, so a bare "action=" with no value falls
				// through to the switch and is rejected as unrecognised.
				if (arg.Length > len)
				{
					string actionArg = arg.Substring(0, len);

					if (0 == string.Compare(actionArg, "action=", true, CultureInfo.InvariantCulture))
					{
						// DoNothing doubles as "not yet set", which is how a second action=
						// argument is detected.
						if(m_action != Action.DoNothing)
						{
							throw new RegisterDBModuleException("Can't have more than one \"action=\" argument.");
						}
						string s = arg.Substring(len);
						// The value is matched case-insensitively, so action=install and
						// action=INSTALL are both accepted.
						if (0 == string.Compare(s, "Install", true, CultureInfo.InvariantCulture))
						{
							m_action = Action.InstallModule;
							continue;
						}
						if (0 == string.Compare(s, "Uninstall", true, CultureInfo.InvariantCulture))
						{
							m_action = Action.UninstallModule;
							continue;
						}
						throw new RegisterDBModuleException(string.Format(CultureInfo.InvariantCulture, "Unrecognised action \"{0}\".", s));
					}
				}

				len = "configFile=".Length;

				if (arg.Length > len)
				{
					string fileArg = arg.Substring(0, len);

					if (0 == string.Compare(fileArg, "configFile=", true, CultureInfo.InvariantCulture))
					{
						if (m_configPathname != null)
						{
							throw new RegisterDBModuleException("Can't have more than one \"configFile=\" argument.");
						}
						// The value is stored exactly as typed, with no trimming or path
						// resolution. PluginModule.Load receives it as given.
						m_configPathname = arg.Substring(len);
						continue;
					}
				}

				len = "configType=".Length;

				if (arg.Length > len)
				{
					string fileArg = arg.Substring(0, len);

					if (0 == string.Compare(fileArg, "configType=", true, CultureInfo.InvariantCulture))
					{
						if (m_configTypeName != null)
						{
							throw new RegisterDBModuleException("Can't have more than one \"configType=\" argument.");
						}
						m_configTypeName = arg.Substring(len);
						continue;
					}
				}

				len = "runtimeFile=".Length;

				if (arg.Length > len)
				{
					string fileArg = arg.Substring(0, len);

					if (0 == string.Compare(fileArg, "runtimeFile=", true, CultureInfo.InvariantCulture))
					{
						if (m_runtimePathname != null)
						{
							throw new RegisterDBModuleException("Can't have more than one \"runtimeFile=\" argument.");
						}
						m_runtimePathname = arg.Substring(len);
						continue;
					}
				}

				len = "runtimeType=".Length;

				if (arg.Length > len)
				{
					string fileArg = arg.Substring(0, len);

					if (0 == string.Compare(fileArg, "runtimeType=", true, CultureInfo.InvariantCulture))
					{
						if (m_runtimeTypeName != null)
						{
							throw new RegisterDBModuleException("Can't have more than one \"runtimeType=\" argument.");
						}
						m_runtimeTypeName = arg.Substring(len);
						continue;
					}
				}

				len = "moduleId=".Length;

				if (arg.Length > len)
				{
					string idArg = arg.Substring(0, len);

					if (0 == string.Compare(idArg, "moduleId=", true, CultureInfo.InvariantCulture))
					{
						// A Guid has no null state, so m_gotModuleId records whether moduleId= has
						// already been seen.
						if (m_gotModuleId)
						{
							throw new RegisterDBModuleException("Can't have more than one \"moduleId=\" argument.");
						}
						string guidArg = arg.Substring(len);
						try
						{
							// A malformed GUID's format exception is rewrapped, so Main reports it
							// as an invalid command-line argument.
							m_moduleId = new Guid(guidArg);
							m_gotModuleId = true;
						}
						catch (Exception ex)
						{
							throw new RegisterDBModuleException("Unrecognised module identifier.\r\n" + ex.Message);
						}
						continue;
					}
				}

				len = "moduleVersion=".Length;

				if (arg.Length > len)
				{
					string versArg = arg.Substring(0, len);

					if (0 == string.Compare(versArg, "moduleVersion=", true, CultureInfo.InvariantCulture))
					{
						if (m_moduleVersion != null)
						{
							throw new RegisterDBModuleException("Can't have more than one \"moduleVersion=\" argument.");
						}
						string s = arg.Substring(len);
						try
						{
							m_moduleVersion = new Version(s);
						}
						catch (Exception ex)
						{
							throw new RegisterDBModuleException("Unrecognised module version number.\r\n" + ex.Message);
						}
						if ((m_moduleVersion.Build == -1) || (m_moduleVersion.Revision == -1))
						{
							throw new RegisterDBModuleException("The module version number must include Build and Revision; i.e. all four parts must be specified.");
						}
						continue;
					}
				}

				// The flags must match exactly; both letter cases are listed because this switch
				// is case-sensitive. Anything else that reaches here, including a later "/?",
				// throws.
				switch (arg)
				{
					case "/i":
					case "/I":
						m_ignorePluginModulesListReadErrors = true;
						continue;

					case "/e":
					case "/E":
						m_removeEarlierVersionsOnInstall = true;
						continue;

					case "/l":
					case "/L":
						m_noInstallIfLaterVersion = true;
						continue;

					case "/r":
					case "/R":
						m_storeRelativePathnames = true;
						continue;

					default:
						throw new RegisterDBModuleException(string.Format(CultureInfo.InvariantCulture, 
							"Unrecognised (or invalid use of) argument \"{0}\"", arg));
				}
			}

			// These checks run after every argument has been read, so the order of arguments
			// doesn't matter. Arguments the chosen action doesn't use, such as moduleId= with
			// Install, are accepted and ignored.
			if (m_action == Action.DoNothing)
			{
				throw new RegisterDBModuleException("No action was specified.");
			}

			if (m_action == Action.UninstallModule)
			{
				if (!m_gotModuleId)
				{
					throw new RegisterDBModuleException("The identifier of the module to uninstall is missing.");
				}
			}

			if (m_action == Action.InstallModule)
			{
				if (m_configPathname == null)
				{
					throw new RegisterDBModuleException("The pathname of the assembly that contains the configuration type is missing.");
				}
				if (m_configTypeName == null)
				{
					throw new RegisterDBModuleException("The name of the configuration type is missing.");
				}
				if (m_runtimePathname == null)
				{
					throw new RegisterDBModuleException("The pathname of the assembly that contains the runtime type is missing.");
				}
				if (m_runtimeTypeName == null)
				{
					throw new RegisterDBModuleException("The name of the runtime type is missing.");
				}
			}
		}


		/// <summary>
		/// Writes copyright message and specified message to standard output.
		/// </summary>
		/// <param name="message">The message to write to standard output.</param>
		private static void WriteMessage(string message)
		{
			// Every normal message starts with the banner on standard output. WriteErrorMessage
			// does the same on standard error, so scripts can separate the two streams.
			WriteCopyrightMessage(Console.Out);
			Console.Out.WriteLine(message);
		}


		/// <summary>
		/// Writes copyright message and specified error message to
		/// standard error.
		/// </summary>
		/// <param name="errorMsg">The error message to write to standard error.</param>
		private static void WriteErrorMessage(string errorMsg)
		{
			WriteCopyrightMessage(Console.Error);
			Console.Error.WriteLine(errorMsg);
		}


		/// <summary>
		/// Writes usage message to the console.
		/// </summary>
		private static void WriteUsageText()
		{
			WriteCopyrightMessage(Console.Out);
			// Console.WriteLine writes to Console.Out, the same writer that received the banner
			// just above.
			Console.WriteLine("Installs/uninstalls a plugin module that's used by the DataBatcher application.");
			Console.WriteLine("");

			Console.WriteLine("RegisterDBModule action={Install|Uninstall} [configFile=<filePath>] [configType=<fullTypeName>] [runtimeFile=<filePath>] [runtimeType=<fullTypeName>] [moduleId=<guid>] [moduleVersion=<version>] [/i] [/e] [/l] [/r]");
			Console.WriteLine("");

			Console.WriteLine("  action={Install|Uninstall}");
			Console.WriteLine("            Specifies whether to install or uninstall.");
			Console.WriteLine("  [configFile=<filePath>]");
			Console.WriteLine("            Pathname of configuration assembly to install.");
			Console.WriteLine("  [configType=<fullTypeName>]");
			Console.WriteLine("            Name of configuration type to install.");
			Console.WriteLine("  [runtimeFile=<filePath>]");
			Console.WriteLine("            Pathname of runtime assembly to install.");
			Console.WriteLine("  [runtimeType=<fullTypeName>]");
			Console.WriteLine("            Name of runtime type to install.");

			Console.WriteLine("  [moduleId=<guid>]");
			Console.WriteLine("            GUID of the module to uninstall.");
			Console.WriteLine("  [moduleVersion=<version>]");
			Console.WriteLine("            Version number of the module to uninstall.");

			Console.WriteLine("");
			Console.WriteLine("  /i        Ignore errors when reading the Plugin Modules List file.");
			Console.WriteLine("  /e        Remove earlier versions when installing a plugin module.");
			Console.WriteLine("  /l        Don't install a plugin module if a later version is installed.");
			Console.WriteLine("  /r        Store relative pathnames when installing.");

			Console.WriteLine("");

			Console.WriteLine("For full details, see file 'RegisterDBModule Readme.txt'.");
		}


		/// <summary>
		/// Writes copyright message to a writer.
		/// </summary>
		/// <param name="tw">Writer to output message to.</param>
		private static void WriteCopyrightMessage(TextWriter tw)
		{
			tw.WriteLine(m_applicationName + ".exe  Version " + GetFileVersionNumber().ToString());
			tw.WriteLine("Copyright (c) 2006-2007 Example Software Ltd.  All Rights Reserved.");
			tw.WriteLine("");
		}


		/// <summary>
		/// Gets RegisterDBModule's file version number.
		/// </summary>
		/// <returns>File version number of RegisterDBModule.exe</returns>
		private static Version GetFileVersionNumber()
		{
			return GetVersion(typeof(AssemblyFileVersionAttribute), Assembly.GetExecutingAssembly());
		}


		/// <summary>
		/// Gets an assembly's version number.
		/// </summary>
		/// <param name="versionAttributeType">The type of attribute
		/// used to store the version number.  This should be
		/// System.Reflection.AssemblyInformationalVersionAttribute
		/// or System.Reflection.AssemblyFileVersionAttribute.</param>
		/// <param name="assembly">The assembly whose version number
		/// is required.</param>
		/// <returns>The assembly's version number, or 1.0.0.0 if the
		/// version number cannot be determined.</returns>
		private static Version GetVersion(Type versionAttributeType, Assembly assembly)
		{
			try
			{
				// The type's name is compared, and for this attribute the version is read from the
				// assembly name instead of from custom attributes.
				if (versionAttributeType.Name == "AssemblyVersionAttribute")
				{
					return assembly.GetName().Version;
				}

				// When the attribute is absent, versions[0] throws and the catch returns 1.0.0.0.
				// An attribute string that Version can't parse, such as "1.0 beta", reaches the
				// same fallback.
				object[] versions = assembly.GetCustomAttributes(versionAttributeType, false);
				object version = versions[0];

				string s;

				if (version is AssemblyInformationalVersionAttribute)
				{
					s = ((AssemblyInformationalVersionAttribute) version).InformationalVersion;
				}
				else if (version is AssemblyFileVersionAttribute)
				{
					s = ((AssemblyFileVersionAttribute) version).Version;
				}
				else
				{
					s = "1.0.0.0";
				}

				return new Version( s.Trim() );
			}
			catch
			{
				return new Version(1, 0, 0, 0);
			}
		}

		/// <summary>
		/// A Windows shell API that writes the relative path into the caller's StringBuilder. Its
		/// int result is 1 in the only case the install code treats as success.
		/// </summary>
		[DllImport( "shlwapi.dll", EntryPoint="PathRelativePathTo" )]
		private static extern int PathRelativePathTo(StringBuilder outRelativePath, string fromPath, uint fromAttributes, string toPath, uint toAttributes);
	}
}
