/*
 * Runs the migration program end to end in a child process with a temporary HOME as its documents
 * folder and a temporary install folder holding settings.ini and database files. The tests then
 * check which files were copied where and read the rewritten settings copy through IniFile. The
 * last two tests check IniFile itself: names match case-insensitively, missing entries read as "",
 * and where each write lands among existing lines.
 */
using System;
using System.Collections.Generic;
using System.IO;
using STDL6Migrate;
using Xunit;

namespace Programs.Tests
{
    public class MigrateTests
    {
        /// <summary>
        /// xUnit makes a new instance for each test, so every test gets its own empty home and
        /// install folders.
        /// </summary>
        private readonly string home = ChildProcess.NewFolder();
        private readonly string install = ChildProcess.NewFolder();

        // The program keeps state in static fields and writes to the documents folder, which is
        // $HOME under Mono, so each run is a child process with its own HOME.
        private int Migrate()
        {
            string exe = typeof(STDL6Migrate.Program).Assembly.Location;
            // The program gets the install folder and a path that does not exist as its two
            // arguments, and runs inside the install folder.
            return ChildProcess.Run(exe, install, new Dictionary<string, string> { { "HOME", home } }, install, Path.Combine(install, "missing"));
        }

        // Windows-style parts such as "Swift To-Do List\\x" are plain file names on Linux.
        private string Documents(string name)
        {
            return Path.Combine(home, "Swift To-Do List\\" + name);
        }

        private string Database(string relativePath)
        {
            string path = Path.Combine(install, relativePath);
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            // Each file holds its own relative path as text, so a later read shows which source
            // file ended up at a target.
            File.WriteAllText(path, relativePath);
            return path;
        }

        private string WriteSettings(string text)
        {
            string ini = Path.Combine(install, "settings.ini");
            File.WriteAllText(ini, text);
            return ini;
        }

        [Fact]
        public void Migrate_copies_the_databases_and_writes_their_new_paths()
        {
            // DefaultDB is expected at the top of the documents folder; LastDBFile and
            // RecentProject1 in the dated "Imported" subfolder.
            string ini = WriteSettings("[General]\nDefaultDB=" + Database("default.stdl") + "\nLastDBFile=" + Database("last.stdl")
                + "\n[Recent]\nRecentProject1=" + Database("recent.stdl") + "\n");
            // This database is named nowhere in the settings, yet it is still expected in the
            // dated subfolder.
            Database(Path.Combine("demo", "extra.stdl"));
            string source = File.ReadAllText(ini);

            Assert.Equal(0, Migrate());

            DateTime now = DateTime.Now;
            // Year, month and day are joined without zero padding, matching the folder name the
            // program makes.
            string imported = "V6 Databases Imported " + now.Year + "-" + now.Month + "-" + now.Day + "\\";
            Assert.Equal("default.stdl", File.ReadAllText(Documents("default.stdl")));
            Assert.Equal("last.stdl", File.ReadAllText(Documents(imported + "last.stdl")));
            Assert.Equal(Path.Combine("demo", "extra.stdl"), File.ReadAllText(Documents(imported + "extra.stdl")));
            var settings = new IniFile(Documents("settings.ini"));
            Assert.Equal(Documents("default.stdl"), settings.IniReadValue("General", "DefaultDB"));
            Assert.Equal(Documents(imported + "last.stdl"), settings.IniReadValue("General", "LastDBFile"));
            Assert.Equal(Documents(imported + "recent.stdl"), settings.IniReadValue("Recent", "RecentProject1"));
            Assert.Equal("true", settings.IniReadValue("STDL7", "MigratedToSTDL7"));
            // The install folder's settings.ini is left byte for byte as it was; only the
            // documents copy gets new values.
            Assert.Equal(source, File.ReadAllText(ini));

            // A second run finds the flag in the documents copy and leaves everything as it is.
            settings.IniWriteValue("General", "Changed", "1");
            // The value written just before survives, and the second run makes no numbered copy of
            // default.stdl.
            Assert.Equal(255, Migrate());
            Assert.Equal("1", settings.IniReadValue("General", "Changed"));
            Assert.False(File.Exists(Documents("default (1).stdl")));
        }

        [Fact]
        public void Migrate_makes_the_documents_folder_when_no_database_was_copied()
        {
            WriteSettings("[General]\nDefaultDB=\n");
            // Without a home folder the program has to create it itself before writing the
            // settings copy.
            Directory.Delete(home);

            Assert.Equal(0, Migrate());

            Assert.Equal("true", new IniFile(Documents("settings.ini")).IniReadValue("STDL7", "MigratedToSTDL7"));
        }

        // Main's -1 reaches the parent process as exit code 255.
        [Fact]
        public void Migrate_refuses_an_ini_already_migrated_or_missing()
        {
            // No settings.ini exists yet in the install folder.
            Assert.Equal(255, Migrate());

            WriteSettings("[General]\nDefaultDB=" + Database("default.stdl") + "\n[STDL7]\nMigratedToSTDL7=true\n");

            Assert.Equal(255, Migrate());
            // Neither refusal wrote anything into home.
            Assert.Empty(Directory.GetFileSystemEntries(home));
        }

        [Fact]
        public void Migrate_gives_a_taken_target_name_a_number()
        {
            WriteSettings("[General]\nDefaultDB=" + Database("default.stdl") + "\n");
            // The target name is already used, so the program copies to "default (1).stdl" and
            // records that path instead.
            File.WriteAllText(Documents("default.stdl"), "taken");

            Assert.Equal(0, Migrate());

            Assert.Equal("taken", File.ReadAllText(Documents("default.stdl")));
            Assert.Equal(Documents("default (1).stdl"), new IniFile(Documents("settings.ini")).IniReadValue("General", "DefaultDB"));
        }

        [Fact]
        public void IniFile_reads_names_case_insensitively_and_missing_entries_as_empty()
        {
            string path = Path.Combine(home, "a.ini");
            Assert.Equal("", new IniFile(path).IniReadValue("General", "Key"));
            // The value is everything after the first '=', trimmed, so "key =  a=b  " reads "a=b";
            // Name belongs to Other, so looking it up under General reads "".
            File.WriteAllText(path, "[General]\nkey =  a=b  \n[Other]\nName=x\n");
            var ini = new IniFile(path);

            Assert.Equal("a=b", ini.IniReadValue("GENERAL", "KEY"));
            Assert.Equal("", ini.IniReadValue("General", "Name"));
            Assert.Equal("", ini.IniReadValue("Missing", "Key"));
        }

        [Fact]
        public void IniFile_writes_in_place_into_its_section_or_as_a_new_section()
        {
            string path = Path.Combine(home, "a.ini");
            var ini = new IniFile(path);
            ini.IniWriteValue("General", "Key", "1");
            // Adds a comment line, a blank line and a second section after the first write.
            File.AppendAllText(path, "; note\n\n[Other]\nName=x\n");

            ini.IniWriteValue("general", "KEY", "2");
            ini.IniWriteValue("General", "Added", "3");
            ini.IniWriteValue("New", "Key", "4");

            // KEY=2 takes the casing of the write call in place of the old line; SectionEnd steps
            // back over the blank line, so Added=3 goes after "; note" and before the blank; the
            // missing section New is appended at the very end.
            Assert.Equal(new[] { "[General]", "KEY=2", "; note", "Added=3", "", "[Other]", "Name=x", "[New]", "Key=4" }, File.ReadAllLines(path));
        }
    }
}
