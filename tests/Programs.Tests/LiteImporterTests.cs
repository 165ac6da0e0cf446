/*
 * Runs a copy of the importer exe in a fresh folder and checks its two argument forms. "@file"
 * looks for a database folder and writes its path into file; "#destination" followed by a data
 * folder copies the database files across. In each of these tests, exit code 1 means the work was
 * done and 0 means it failed.
 */
using System.IO;
using System.Linq;
using Xunit;

namespace Programs.Tests
{
    public class LiteImporterTests
    {
        // Locate reads the folder of the exe itself, so each test runs its own copy.
        private static string CopyOfExe(string folder)
        {
            string exe = Path.Combine(folder, "LiteImporter.exe");
            // Overwrite is on, since one test runs the exe twice in the same folder.
            File.Copy(typeof(LiteImporter.Program).Assembly.Location, exe, true);
            return exe;
        }

        private static int Run(string folder, params string[] args)
        {
            // The copy runs with its own folder as working directory and only the inherited
            // environment.
            return ChildProcess.Run(CopyOfExe(folder), folder, null, args);
        }

        [Fact]
        public void Locate_writes_the_exe_folder_when_databasetree_txt_is_beside_it()
        {
            string folder = ChildProcess.NewFolder();
            // An empty databasetree.txt is enough for this test; only its presence is set up.
            File.WriteAllText(Path.Combine(folder, "databasetree.txt"), "");
            string tempFile = Path.Combine(folder, "found.tmp");

            Assert.Equal(1, Run(folder, "@" + tempFile));
            // The temp file holds just the folder path, with nothing after it.
            Assert.Equal(folder, File.ReadAllText(tempFile));
        }

        [Fact]
        public void Locate_falls_back_to_the_Database_subfolder_and_fails_when_nothing_is_found()
        {
            string folder = ChildProcess.NewFolder();
            string tempFile = Path.Combine(folder, "found.tmp");

            // With no marker file in the folder or a Database subfolder, the exe exits 0 and does
            // not create the temp file.
            Assert.Equal(0, Run(folder, "@" + tempFile));
            Assert.False(File.Exists(tempFile));

            string database = Directory.CreateDirectory(Path.Combine(folder, "Database")).FullName;
            // A tree.txt inside the Database subfolder is what makes the second run succeed.
            File.WriteAllText(Path.Combine(database, "tree.txt"), "");

            Assert.Equal(1, Run(folder, "@" + tempFile));
            Assert.Equal(database, File.ReadAllText(tempFile));
        }

        [Fact]
        public void Copy_copies_only_the_database_files()
        {
            string folder = ChildProcess.NewFolder();
            string data = Directory.CreateDirectory(Path.Combine(folder, "data")).FullName;
            string destination = Directory.CreateDirectory(Path.Combine(folder, "dest")).FullName;
            // notes.txt is the only one of these names the expected list leaves out.
            foreach (string name in new[] { "tree.txt", "tasktypes.txt", "list001", "list002", "databaselist001", "notes.txt" })
            {
                File.WriteAllText(Path.Combine(data, name), name);
            }

            Assert.Equal(1, Run(folder, "#" + destination, data));
            // Ordinal sorting makes the comparison independent of the order GetFiles returns names
            // in.
            Assert.Equal(new[] { "databaselist001", "list001", "list002", "tasktypes.txt", "tree.txt" },
                Directory.GetFiles(destination).Select(Path.GetFileName).OrderBy(n => n, System.StringComparer.Ordinal));
            // Each file's content is its own name, so this shows the contents come across with the
            // file.
            Assert.Equal("list002", File.ReadAllText(Path.Combine(destination, "list002")));
        }

        [Fact]
        public void Copy_fails_on_a_missing_data_folder_and_other_arguments_fail()
        {
            string folder = ChildProcess.NewFolder();

            // A data folder that does not exist and a missing data argument both give exit code 0.
            Assert.Equal(0, Run(folder, "#" + folder, Path.Combine(folder, "missing")));
            Assert.Equal(0, Run(folder, "#" + folder));
        }
    }
}
