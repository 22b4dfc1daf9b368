/*
 * Checks single validation rules by passing small solution fragments to the fixture's Check and
 * asserting the exact message, and in some cases the locator, in its report. ErrorsOf insists on a
 * failed verdict and rejoins wrapped message lines, so a long message can be matched as one
 * string. Each Theory case pairs one malformed input with the message it must produce.
 */
using System.Text.RegularExpressions;
using Xunit;

namespace SdlintTests
{
    public class RuleTests
    {
        /// <summary>
        /// The version defaults to "1.0", so a case varies only the solutions unless it passes a
        /// version.
        /// </summary>
        static string ErrorsOf(string solutions, string version = "1.0")
        {
            using (var sdlint = new Sdlint())
            {
                string output = sdlint.Check(solutions, version);
                // Requiring the "has errors." verdict keeps a case from passing on a message that
                // did not fail the manifest.
                Assert.Contains("has errors.", output);
                // Messages wrap onto lines indented by 10; their locators stand on lines indented by 14.
                return Regex.Replace(output, "\n {10}(?! )", "");
            }
        }

        /// <summary>
        /// These cases cover an alias without lcid, a second alias for lcid 1033 reported at
        /// alias[2] and naming the first value A, and the type value 'widget'.
        /// </summary>
        [Theory]
        [InlineData("<solutionID>Pane</solutionID><type>other</type><alias>Pane</alias>",
            "at Node alias, required 'lcid' attribute is missing", "solution[1]/alias[1]")]
        [InlineData("<solutionID>Pane</solutionID><type>other</type><alias lcid=\"1033\">A</alias><alias lcid=\"1033\">B</alias>",
            "Alias for lcid 1033 already specified as A; B is a duplicate", "solution[1]/alias[2]")]
        [InlineData("<solutionID>Pane</solutionID><type>widget</type><alias lcid=\"*\">Pane</alias>",
            "Enumerated property type has illegal value widget", "solution[1]/type[1]")]
        public void ReportsIllegalElementValuesAtTheirLocator(string solution, string error, string locator)
        {
            // The expected locators are rooted at {m.xml}/manifest, which is the name under which
            // Check's manifest is reported.
            string output = ErrorsOf("<solution>" + solution + "</solution>");
            Assert.Contains(error, output);
            Assert.Contains("{m.xml}/manifest/" + locator, output);
        }

        [Fact]
        public void ReportsEachIllegalAddinApplicationAtItsOwnLocator()
        {
            // Word is accepted, and only the second application, Visio, is reported.
            string output = ErrorsOf(Sdlint.Solution("other", "<file><type>COMAddin</type><version>1</version><filePath>Addin.dll</filePath>" +
                "<PROGID>Addin.Connect</PROGID><application>Word</application><application>Visio</application></file>"));
            // After unwrapping, the message sits on one line and its locator follows on the next,
            // indented by fourteen spaces.
            Assert.Contains("Application element value 'Visio' illegal.  Must be one of { Word, Excel }\n" +
                "              {m.xml}/manifest/solution[1]/file[1]/application[2]", output);
        }

        /// <summary>
        /// These cases cover a smartDocument solution without a solutionActionHandler file, managed
        /// true without CLSNAME, the non-Boolean value 'yes', a schema file outside a schema
        /// solution, and a context on a smartDocument solution.
        /// </summary>
        [Theory]
        [InlineData("<file><type>other</type><version>1</version><filePath>notes.txt</filePath></file>",
            "Solutions of type 'smartDocument' require a file of type solutionActionHandler")]
        [InlineData("<file><type>solutionActionHandler</type><version>1</version><filePath>Handler.dll</filePath><managed>true</managed></file>",
            "Files of type 'solutionActionHandler' with 'managed' == TRUE require a 'CLSNAME'")]
        [InlineData("<file><type>solutionActionHandler</type><version>1</version><filePath>Handler.dll</filePath><managed>yes</managed></file>",
            "Could not convert yes to Boolean value")]
        [InlineData(Sdlint.HandlerFile + "<file><type>schema</type><version>1</version><filePath>a.xsd</filePath></file>",
            "Files of type 'schema' can only appear under solutions of type 'schema'")]
        [InlineData(Sdlint.HandlerFile + "<context>urn:x</context>",
            "Solution type 'smartDocument' MUST NOT have a context")]
        public void ChecksTheFilesAndContextOfASolution(string body, string error)
        {
            Assert.Contains(error, ErrorsOf(Sdlint.Solution("smartDocument", body)));
        }

        [Fact]
        public void AllowsOnlyOneSchemaSolution()
        {
            // The schema solutions are given the distinct third arguments A and B, so the error
            // comes from their count.
            string schema = "<file><type>schema</type><version>1</version><filePath>a.xsd</filePath></file>";
            Assert.Contains("Manifests can have only ONE schema solution",
                ErrorsOf(Sdlint.Solution("schema", schema, "A") + Sdlint.Solution("schema", schema, "B")));
        }

        /// <summary>
        /// These cases cover '?', the ideographic comma U+3001, a '..' segment, and the device name
        /// 'nul' even with an extension.
        /// </summary>
        [Theory]
        [InlineData("a?b.dll", "Character '?' is illegal in a path 'a?b.dll'")]
        [InlineData("a\u3001b.dll", "Character '\u3001' is illegal in a path 'a\u3001b.dll'")]
        [InlineData("lib\\..\\b.dll", "Path 'lib\\..\\b.dll' contains a relative path ('..')")]
        [InlineData("lib\\nul.dll", "Path 'lib\\nul.dll' has a DOS device name: 'nul'")]
        public void RejectsIllegalFilePaths(string path, string error)
        {
            // The file carries CLSNAME and managed true, so the message under test comes from
            // filePath, with the prefix "filePath failed to parse: ".
            string file = "<file><type>solutionActionHandler</type><version>1</version><filePath>" + path +
                "</filePath><CLSNAME>Handler.Pane</CLSNAME><managed>true</managed></file>";
            Assert.Contains("filePath failed to parse: " + error, ErrorsOf(Sdlint.Solution("smartDocument", file)));
        }

        [Fact]
        public void AcceptsJapaneseSoundMarksAndPlainNamesInPaths()
        {
            // Katakana with a long sound mark, a hyphen and a digit in a subfolder must pass,
            // while U+3001 above is rejected.
            string file = "<file><type>solutionActionHandler</type><version>1</version><filePath>lib\\ハンドラー-1.dll" +
                "</filePath><CLSNAME>Handler.Pane</CLSNAME><managed>true</managed></file>";
            using (var sdlint = new Sdlint())
                Assert.Contains("is internally consistent.", sdlint.Check(Sdlint.Solution("smartDocument", file)));
        }

        /// <summary>
        /// These cases cover two decimal points, a negative major number, and a major part that is
        /// not a number.
        /// </summary>
        [Theory]
        [InlineData("1.2.3", "String contains multiple decimal points")]
        [InlineData("-1", "Major version number from '-1' is negative.")]
        [InlineData("v1", "Major version number 'v1' from 'v1' is illegal")]
        public void RejectsIllegalVersions(string version, string error)
        {
            // The version string goes to Check as its second argument, apart from the solution.
            Assert.Contains(error, ErrorsOf(Sdlint.Solution("smartDocument"), version));
        }
    }
}
