/*
 * Runs the linter end to end through a disposable Sdlint fixture and checks its printed report: a
 * verdict per manifest, the warnings-and-errors summary with locators, the -d and -i switches,
 * link following and its -r switch, usage text, and input that is not a manifest. Each test builds
 * its own fixture in a using block, so it is disposed when the test ends.
 */
using System.Linq;
using Xunit;

namespace SdlintTests
{
    public class JobTests
    {
        [Fact]
        public void VerifiesEachManifestAndSummarisesWarningsAndErrorsWithLocators()
        {
            using (var sdlint = new Sdlint())
            {
                // Two comments stand ahead of the solution, and the manifest must still verify, so
                // leading comments must not disturb verification.
                sdlint.Write("good.xml", Sdlint.Manifest("<!-- first --><!-- second -->" + Sdlint.Solution("smartDocument")));
                // The version '1.x' and the missing uri element are meant to yield the expected
                // error and warning.
                sdlint.Write("bad.xml", "<manifest xmlns=\"http://schemas.microsoft.com/office/xmlexpansionpacks/2003\"><version>1.x</version>" +
                    Sdlint.Solution("other", "") + "</manifest>");

                string output = sdlint.Run("good.xml", "bad.xml");

                Assert.Contains("Verification complete!  Manifest 'good.xml' is internally consistent.", output);
                Assert.Contains("Verification complete!  Manifest 'bad.xml' has errors.", output);
                // If the heading for bad.xml is absent, IndexOf returns -1 and Substring throws,
                // failing the test. Otherwise the slice keeps the summary assertions from being
                // met by good.xml's part of the report.
                string bad = output.Substring(output.IndexOf("Verifying manifest file bad.xml"));
                Assert.Contains("Summary of Warnings & Errors", bad);
                Assert.Contains("WARNING   No uri element was found", bad);
                Assert.Contains("ERROR     Minor version number 'x' from '1.x' is illegal", bad);
                // A locator is the file name in braces followed by an element path with 1-based
                // positions.
                Assert.Contains("{bad.xml}/manifest/version[1]", bad);
                // Piped output carries no colour codes and wraps within 80 columns.
                Assert.DoesNotContain("\x1b", output);
                // Trimming '\r' after splitting on '\n' lets the 80-column check hold for both LF
                // and CRLF line endings.
                Assert.All(output.Split('\n'), line => Assert.True(line.TrimEnd('\r').Length <= 80, line));
            }
        }

        [Fact]
        public void DumpsPropertiesAndShowsInfoMessages()
        {
            using (var sdlint = new Sdlint())
            {
                sdlint.Write("m.xml", Sdlint.Manifest(Sdlint.Solution("smartDocument")));

                // -d prints each property as an indented "name: value" line, and -i adds an INFO
                // line per validated node.
                Assert.Contains("  solutionID: Pane", sdlint.Run("-d", "m.xml"));
                Assert.Contains("INFO      Validating Node solutionID(Pane)", sdlint.Run("-i", "m.xml"));
            }
        }

        [Fact]
        public void FollowsManifestLinksOnceUnlessToldNotTo()
        {
            using (var sdlint = new Sdlint())
            {
                // a.xml and b.xml link to each other, so a run must visit b once and then skip a
                // when b links back.
                sdlint.Write("a.xml", Sdlint.Manifest("<manifestURL>b.xml</manifestURL>"));
                sdlint.Write("b.xml", Sdlint.Manifest("<manifestURL>a.xml</manifestURL>"));

                string output = sdlint.Run("a.xml");
                Assert.Contains("Verifying manifest file b.xml...", output);
                Assert.Contains("Skipping manifest file a.xml.... Already processed...", output);

                // With -r no link is followed, so b.xml never appears in the output.
                Assert.DoesNotContain("b.xml...", sdlint.Run("-r", "a.xml"));
            }
        }

        [Fact]
        public void ShowsUsageAndReportsFilesThatAreNoManifest()
        {
            using (var sdlint = new Sdlint())
            {
                // Both an empty argument list and the unknown switch -x must start the output with
                // usage text.
                Assert.StartsWith("Usage: sdLint [-d] [-i] [-r]", sdlint.Run());
                Assert.StartsWith("Usage: sdLint [-d] [-i] [-r]", sdlint.Run("-x", "m.xml"));

                sdlint.Write("text.xml", "not xml");
                sdlint.Write("other.xml", "<manifest xmlns=\"urn:other\"/>");
                // text.xml fails XML parsing while other.xml parses but has the wrong namespace,
                // and both are reported in one run.
                string output = sdlint.Run("text.xml", "other.xml");
                Assert.Contains("Manifest is not a valid XML file", output);
                Assert.Contains("Namespace for element manifest is incorrect.  Found urn:other", output);
            }
        }
    }
}
