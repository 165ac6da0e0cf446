/*
 * Starts a built program under mono as a child process and waits for its exit code, and makes
 * fresh temporary folders for the tests to work in.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;

namespace Programs.Tests
{
    /// <summary>Runs a built program as its users start it: mono PROGRAM ARGS.</summary>
    internal static class ChildProcess
    {
        public static int Run(string exe, string workingFolder, IDictionary<string, string> environment, params string[] args)
        {
            // Every argument, the exe path first, is wrapped in double quotes and joined with
            // spaces, so a path that contains spaces still reaches the program as one argument.
            var info = new ProcessStartInfo("mono", string.Join(" ", new[] { exe }.Concat(args).Select(a => "\"" + a + "\"")))
            {
                UseShellExecute = false,
                WorkingDirectory = workingFolder,
            };
            // A null environment leaves the child with only the variables it inherits; given
            // entries replace or add to those.
            foreach (var variable in environment ?? new Dictionary<string, string>())
            {
                info.EnvironmentVariables[variable.Key] = variable.Value;
            }
            using (var process = Process.Start(info))
            {
                process.WaitForExit();
                return process.ExitCode;
            }
        }

        public static string NewFolder()
        {
            // The "N" form of a new GUID is 32 hex digits without dashes, so each call gets its
            // own folder name under the temp path.
            string folder = Path.Combine(Path.GetTempPath(), "parts-tests-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(folder);
            return folder;
        }
    }
}
