using System;
using System.IO;
using System.Collections.Generic;
using System.Reflection;

namespace LiteImporter
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            // Locate mode: args[0] is "@" followed by the temp file path. An empty args[0] throws
            // IndexOutOfRangeException here, since args[0][0] is read before anything else.
            if (args.Length == 1 && args[0][0] == '@')
            {
                // Get the temporary file name.
                string tempFileFullPath = args[0].Substring (1, args[0].Length - 1);

				// Determine the location of the Database data directory. Start by
				// looking in the Lite data directory (where the application is running).
				string applicationFolder = Path.GetDirectoryName (Assembly.GetExecutingAssembly().GetModules()[0].FullyQualifiedName);
				string folderPathname = applicationFolder;
				bool isFound = true;
				// The application folder is tested for databasetree.txt, while the Database
				// subfolders are tested for tree.txt. The two marker names must stay paired with
				// their folders.
				if (!File.Exists (Path.Combine (folderPathname, "databasetree.txt")))
				{
					// Not there. Try the conventional Database subdirectory.
					folderPathname = Path.Combine (applicationFolder, "Database");
					if (!File.Exists (Path.Combine (folderPathname, "tree.txt")))
					{
						// Not there. Try the Database folder in the system's Program
						// Files folder.
						folderPathname = Path.Combine (Environment.GetFolderPath (Environment.SpecialFolder.ProgramFiles), "Swift To-Do List\\Database");
						if (!File.Exists (Path.Combine (folderPathname, "tree.txt")))
						{
							// Not there. Try the Lite Database folder in the system's
							// Program Files folder.
							folderPathname = Path.Combine (Environment.GetFolderPath (Environment.SpecialFolder.ProgramFiles), "Swift To-Do List Lite\\Database");
							if (!File.Exists (Path.Combine (folderPathname, "tree.txt")))
							{
								// Not there. Try the base folder in the system's Program
								// Files folder as the Database folder.
								folderPathname = Path.Combine (Environment.GetFolderPath (Environment.SpecialFolder.ProgramFiles), "Swift To-Do List");
								if (!File.Exists (Path.Combine (folderPathname, "databasetree.txt")))
								{
									// Not there. Try assuming the Database folder is in the
									// conventional Program Files folder.
									folderPathname = Path.Combine ("C:\\Program Files\\Swift To-Do List", "Database");
									if (!File.Exists (Path.Combine (folderPathname, "tree.txt")))
									{
										// Not there. Try the Lite Database folder in the
										// conventional Program Files folder.
										folderPathname = "C:\\Program Files\\Swift To-Do List Lite\\Database";
										if (!File.Exists (Path.Combine (folderPathname, "tree.txt")))
										{
											// Not there. Try the base Program Files folder as the
											// Database folder.
											folderPathname = "C:\\Program Files\\Swift To-Do List";
											if (!File.Exists (Path.Combine (folderPathname, "databasetree.txt")))
											{
												// Every candidate failed. folderPathname keeps the
												// last guess, so only isFound may be trusted from
												// here on.
												isFound = false;
											}
										}
									}
								}
							}
						}
					}
				}

                // Write the location to the temporary file.
				if (isFound)
				{
                	File.WriteAllText (tempFileFullPath, folderPathname);
				}

                // Exit.
				Environment.Exit (isFound ? 1 : 0);
                return isFound ? 1 : 0;

            }
            // Copy mode: args[0] is "#" followed by the destination folder and args[1] is the data
            // folder. As in locate mode, an empty args[0] throws before the prefix test.
            if (args.Length == 2 && args[0][0] == '#')
            {
                // Get the temporary folder path.
                string tempFolderPath = args[0].Substring (1, args[0].Length - 1);

                // Get the Database data directory path.
                string folderPathname = args[1];

                // Copy the Lite database files to the temporary directory.
                try
                {
                    // Database bases.
                    string[] pathnames = {Path.Combine(folderPathname, "tree.txt"),
                                      Path.Combine(folderPathname, "databasetree.txt"),
                                      Path.Combine(folderPathname, "tasktypes.txt"),
                                      Path.Combine(folderPathname, "databasetasktypes.txt")};
                    // Files that are absent are skipped. Only these four fixed names are copied,
                    // and existing copies in the destination are overwritten.
                    foreach (string pathname in pathnames)
                    {
                        string new_pathname = Path.Combine (tempFolderPath, Path.GetFileName (pathname));
                        if (File.Exists (pathname))
                        {
                            File.Copy (pathname, new_pathname, true);
                        }
                    }
                    // Databases.
                    string[] files = Directory.GetFiles (folderPathname, "list???");
                    foreach (string pathname in files)
                    {
                        string new_pathname = Path.Combine (tempFolderPath, Path.GetFileName (pathname));
                        if (File.Exists (pathname))
                        {
                            File.Copy (pathname, new_pathname, true);
                        }
                    }
                    // Database databases.
                    files = Directory.GetFiles (folderPathname, "databaselist???");
                    foreach (string pathname in files)
                    {
                        string new_pathname = Path.Combine (tempFolderPath, Path.GetFileName (pathname));
                        if (File.Exists (pathname))
                        {
                            File.Copy (pathname, new_pathname, true);
                        }
                    }
                }
                catch
                {
                    Environment.Exit (0);
                    return 0;
                }
                Environment.Exit (1);
                return 1;

            }

            // Anything other than the two recognised forms is treated as failure.
            Environment.Exit (0);
            return 0;
        }

    }
}
