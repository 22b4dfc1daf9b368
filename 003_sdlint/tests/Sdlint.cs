/*
 * Builds XML manifest strings, writes them into a temporary folder owned by each instance, and
 * runs sdlint.exe under mono in that folder, returning its standard output. The constructor
 * creates the folder and Dispose deletes it recursively, so Write and Run only work between those
 * calls. Check chains Manifest, Write and Run on the fixed name "m.xml", so each call overwrites
 * the previous manifest.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using Xunit;

namespace SdlintTests
{
    /// <summary>Runs sdlint.exe under Mono on manifests written to a folder of the test's own.</summary>
    public sealed class Sdlint : IDisposable
    {
        /// <summary>
        /// Resolved from the test assembly's base directory, four levels up and then into the src
        /// build output.
        /// </summary>
        static readonly string Exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../src/bin/Debug/net48/sdlint.exe");
        /// <summary>
        /// The "N" format gives 32 hex digits without hyphens, so each instance gets a distinct
        /// folder.
        /// </summary>
        readonly string dir = Path.Combine(Path.GetTempPath(), "sdlint-" + Guid.NewGuid().ToString("N"));

        public Sdlint() { Directory.CreateDirectory(dir); }
        public void Dispose() { Directory.Delete(dir, true); }

        public const string HandlerFile =
            "<file><type>solutionActionHandler</type><version>1.0</version><filePath>Handler.dll</filePath>" +
            "<CLSNAME>Handler.Pane</CLSNAME><managed>true</managed></file>";

        /// <summary>
        /// Values are concatenated without XML escaping, and id fills both solutionID and alias.
        /// </summary>
        public static string Solution(string type, string body = HandlerFile, string id = "Pane") =>
            "<solution><solutionID>" + id + "</solutionID><type>" + type + "</type><alias lcid=\"*\">" + id + "</alias>" + body + "</solution>";

        public static string Manifest(string body, string version = "1.0") =>
            "<manifest xmlns=\"http://schemas.microsoft.com/office/xmlexpansionpacks/2003\"><version>" + version +
            "</version><uri>urn:example:contract</uri>" + body + "</manifest>";

        public string Write(string name, string xml)
        {
            File.WriteAllText(Path.Combine(dir, name), xml);
            return name;
        }

        public string Run(params string[] args)
        {
            // Each argument is wrapped in double quotes so names with spaces stay one argument.
            var start = new ProcessStartInfo("mono", "\"" + Exe + "\" " + string.Join(" ", args.Select(a => "\"" + a + "\"")))
            {
                WorkingDirectory = dir,
                UseShellExecute = false,
                RedirectStandardOutput = true,
            };
            start.EnvironmentVariables.Remove("COLUMNS");
            using (var process = Process.Start(start))
            {
                // Output is read fully before WaitForExit, since waiting first could block once
                // the child fills the pipe.
                string output = process.StandardOutput.ReadToEnd();
                process.WaitForExit();
                // A nonzero exit code fails the test.
                Assert.Equal(0, process.ExitCode);
                return output;
            }
        }

        /// <summary>The output of a run on one manifest holding the given solutions.</summary>
        public string Check(string solutions, string version = "1.0") => Run(Write("m.xml", Manifest(solutions, version)));
    }
}
