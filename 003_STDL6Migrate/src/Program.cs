using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;

namespace STDL6Migrate
{

	public static class Program
	{

		#region MAIN

		public static int Main(string[] args)
		{
			if (args.Length > 0)
			{
				OriginalInstallationPath = args[0];
			}

			if (args.Length > 1)
			{
				NewInstallationPath = args[1];
			}

			OriginalInstallationPathUsed = OriginalInstallationPath != null ? System.IO.Directory.Exists(OriginalInstallationPath) : false;
			NewInstallationPathUsed = NewInstallationPath != null ? System.IO.Directory.Exists(NewInstallationPath) : false;

			string sIniFile = System.IO.Path.Combine(OriginalInstallationPath, "settings.ini");

			// The path is combined before the existence flag is checked. Fallbacks are tried in
			// order: the first argument, the second argument, Program Files, and then two fixed
			// install locations.
			if ((!System.IO.File.Exists(sIniFile)) || (!OriginalInstallationPathUsed))
			{
				sIniFile = System.IO.Path.Combine(NewInstallationPath, "settings.ini");

				if ((!System.IO.File.Exists(sIniFile)) || (!NewInstallationPathUsed))
				{
					sIniFile = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), "Swift To-Do List\\settings.ini");

					if (!System.IO.File.Exists(sIniFile))
					{
						sIniFile = "C:\\Program Files\\Swift To-Do List\\settings.ini";

						if (!System.IO.File.Exists(sIniFile))
						{
							sIniFile = "C:\\Program Files (x86)\\Swift To-Do List\\settings.ini";

							if (!System.IO.File.Exists(sIniFile))
							{
								return -1;
							}
						}
					}
				}
			}

			IniFile iIniFile = new IniFile(sIniFile);

			string sMigrated = iIniFile.IniReadValue("STDL7", "MigratedToSTDL7");

			// The flag is written to the documents copy, so that copy is asked too.
			string sNewIniFile = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "Swift To-Do List\\settings.ini");

			if (sMigrated != "true")
			{
				sMigrated = new IniFile(sNewIniFile).IniReadValue("STDL7", "MigratedToSTDL7");
			}

			// already migrated?

			if (sMigrated == "true")
			{
				return -1;
			}

			Dictionary<string, string> dictSTDLFiles = new Dictionary<string, string>();

			string sDefaultDB = iIniFile.IniReadValue("General", "DefaultDB");
			bool bDefaultDBExists = System.IO.File.Exists(sDefaultDB);

			// Only the default database goes to the documents folder root. Everything else goes
			// into a dated "V6 Databases Imported" subfolder. If DefaultDB is missing, LastDBFile
			// takes the root slot instead.
			ProcessSTDLFile(sDefaultDB, dictSTDLFiles, bDefaultDBExists);

			string sLastDBFile = iIniFile.IniReadValue("General", "LastDBFile");
			ProcessSTDLFile(sLastDBFile, dictSTDLFiles, !bDefaultDBExists);

			// The recent entries and the folder scan run after DefaultDB and LastDBFile. That way
			// a file already taken as the default keeps its root-level target.
			for (int i = 1; i <= 10; i++)
			{
				ProcessSTDLFile(iIniFile.IniReadValue("Recent", "RecentProject" + i.ToString(CultureInfo.InvariantCulture)), dictSTDLFiles, false);
			}

			// look for other STDL databases in the STDL6 folder - in case of demo version
			// add it to our list

			string sPath = null;

			if (OriginalInstallationPathUsed)
			{
				sPath = OriginalInstallationPath;
			}
			else if (NewInstallationPathUsed)
			{
				sPath = NewInstallationPath;
			}

			if (sPath != null)
			{
				string[] arrFiles = System.IO.Directory.GetFiles(sPath, "*.stdl", System.IO.SearchOption.AllDirectories);

				foreach (string iFile in arrFiles)
				{
					ProcessSTDLFile(iFile, dictSTDLFiles, false);
				}
			}

			// now write out the new ini file

			try
			{
				// Overwrites an unmarked settings.ini already in the documents folder. From here on, all
				// writes go to the copy, and the source ini is only read.
				System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(sNewIniFile));
				System.IO.File.Copy(sIniFile, sNewIniFile, true);
			}
			catch
			{
				return -1;
			}

			iIniFile = new IniFile(sNewIniFile);

			// now that they are all different, path, filename wise, we can do a mass replace
			if (dictSTDLFiles.ContainsKey(sDefaultDB))
			{
				iIniFile.IniWriteValue("General", "DefaultDB", dictSTDLFiles[sDefaultDB]);
			}

			if (dictSTDLFiles.ContainsKey(sLastDBFile))
			{
				iIniFile.IniWriteValue("General", "LastDBFile", dictSTDLFiles[sLastDBFile]);
			}

			// These values are read back from the copied ini. They match the source values,
			// because the copy was just made.
			for (int i = 1; i <= 10; i++)
			{
				var sValue = iIniFile.IniReadValue("Recent", "RecentProject" + i.ToString(CultureInfo.InvariantCulture));

				if (dictSTDLFiles.ContainsKey(sValue))
				{
					iIniFile.IniWriteValue("Recent", "RecentProject" + i.ToString(CultureInfo.InvariantCulture), dictSTDLFiles[sValue]);
				}
			}

			// Written last, so a run that fails before this point is redone next time. The check
			// at the top reads the flag from the ini it found and from this copy.
			iIniFile.IniWriteValue("STDL7", "MigratedToSTDL7", "true");

			return 0;
		}

		#endregion

		#region COPY FILES

		/// <summary>
		/// Copies one database into the documents folder and records old path -&gt; new path in
		/// dictSTDLFiles. Returns true if the file is copied or was already in the map. Returns
		/// false for empty, missing or out-of-scope paths, when no free name is found, or when the
		/// copy fails.
		/// </summary>
		private static bool ProcessSTDLFile(string sFile, Dictionary<string, string> dictSTDLFiles, bool bDefaultDB)
		{
			if (string.IsNullOrEmpty(sFile))
			{
				return false;
			}

			if (!System.IO.File.Exists(sFile))
			{
				return false;
			}

			// don't process files that weren't created by us - 
			// if someone has an STDL DB stored in music, we don't want to copy it and mess 
			// up their prefs

			bool bProcess = false;

			if (OriginalInstallationPathUsed)
			{
				// Only a match at index 0 counts, so the path must start with the install folder.
				// A database stored elsewhere is left alone.
				if (sFile.IndexOf(OriginalInstallationPath, StringComparison.InvariantCultureIgnoreCase) == 0)
				{
					bProcess = true;
				}
			}

			if (NewInstallationPathUsed)
			{
				if (sFile.IndexOf(NewInstallationPath, StringComparison.InvariantCultureIgnoreCase) == 0)
				{
					bProcess = true;
				}
			}

			if (sFile.IndexOf(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), StringComparison.InvariantCultureIgnoreCase) == 0)
			{
				bProcess = true;
			}

			if (!bProcess)
			{
				return false;
			}

			string sNewFile = null;

			// Must come after the scope check. The same database often shows up as DefaultDB,
			// LastDBFile and a recent entry, so a repeat returns the first copy's path. Without
			// this the file would be copied twice and the Add below would throw on the duplicate
			// key.
			if (dictSTDLFiles.ContainsKey(sFile))
			{
				return true;
			}

			if (bDefaultDB)
			{
				sNewFile = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "Swift To-Do List\\" + System.IO.Path.GetFileName(sFile));

				sNewFile = GetUniqueFileName(sNewFile);

				if (sNewFile == null)
				{
					return false;
				}
			}
			else
			{
				// dtNow is captured once, so every file in one run lands in the same folder. For
				// example, 2024-3-5 has no zero padding.
				sNewFile = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "Swift To-Do List\\V6 Databases Imported " + dtNow.Year + "-" + dtNow.Month + "-" + dtNow.Day + "\\" + System.IO.Path.GetFileName(sFile));

				sNewFile = GetUniqueFileName(sNewFile);

				if (sNewFile == null)
				{
					return false;
				}
			}

			// copy the file where it belongs

			try
			{
				if (!System.IO.Directory.Exists(System.IO.Path.GetDirectoryName(sNewFile)))
				{
					System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(sNewFile));
				}

				System.IO.File.Copy(sFile, sNewFile);
			}
			catch
			{
				return false;
			}

			// and add it to the list

			dictSTDLFiles.Add(sFile, sNewFile);

			return true;
		}

		#endregion

		#region UNIQUE FILENAME

		/// <summary>
		/// Returns the path unchanged if nothing exists there. Otherwise it tries "name (1).ext"
		/// through "name (999).ext", and returns null if all of these are taken. A name without a
		/// stem gets no space, giving "(1).ext".
		/// </summary>
		private static string GetUniqueFileName(string strFileName)
		{
			if ((!File.Exists(strFileName)) && (!Directory.Exists(strFileName)))
			{
				return strFileName;
			}

			string sFileName = Path.GetFileNameWithoutExtension(strFileName);
			string sPathName = Path.Combine(Path.GetDirectoryName(strFileName), sFileName);

			for (int i = 1; i <= 999; i++)
			{
				string sPathNameNum = sPathName;

				if (sFileName != "")
				{
					sPathNameNum = sPathNameNum + " ";
				}

				sPathNameNum = sPathNameNum + "(" + i + ")" + System.IO.Path.GetExtension(strFileName);

				if ((!File.Exists(sPathNameNum)) && (!Directory.Exists(sPathNameNum)))
				{
					return sPathNameNum;
				}
			}

			return null;
		}

		#endregion

		#region VARIABLES

		private static string OriginalInstallationPath = "";
		private static bool OriginalInstallationPathUsed = false;

		private static string NewInstallationPath = "";
		private static bool NewInstallationPathUsed = false;

		private static DateTime dtNow = DateTime.Now;

		#endregion

	}

}
