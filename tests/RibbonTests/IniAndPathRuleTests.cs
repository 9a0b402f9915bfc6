/*
 * Checks the ini and path helpers of GARRILORRibbon: reading and writing bracketed [Key]=value
 * lines, and how GetUNCPath and ExtractFilename treat paths. Each fact makes its own uniquely
 * named temp file or folder, so facts share nothing on disk.
 */
using System;
using System.IO;
using System.Text;
using Revit.GARRILOR;
using Xunit;

namespace RibbonTests
{
    public class IniRuleTests
    {
        /// <summary>
        /// Returns a fresh path in the temp folder. With null text no file is created, so a fact
        /// can read from or write to a missing file.
        /// </summary>
        private static string NewIni(string text)
        {
            var path = Path.Combine(Path.GetTempPath(), "ini-" + Guid.NewGuid().ToString("N") + ".ini");
            if (text != null) File.WriteAllText(path, text);
            return path;
        }

        [Fact]
        public void ReadingFindsTheValueWhereverTheKeyStandsAndOnlyInItsCase()
        {
            // The second key is indented and the lines end in CRLF, yet it is still found. The
            // lowercase lookup below expects an empty string, so reading matches the key's case
            // exactly.
            var ini = NewIni("[ToolBarName]=Mine\r\n  [ShowButton_DraftXL]=false\r\n");
            Assert.Equal("Mine", GARRILORRibbon.ReadValueFromIni("ToolBarName", ini));
            Assert.Equal("false", GARRILORRibbon.ReadValueFromIni("ShowButton_DraftXL", ini));
            Assert.Equal("", GARRILORRibbon.ReadValueFromIni("toolbarname", ini));
            Assert.Equal("", GARRILORRibbon.ReadValueFromIni("Missing", ini));
            // A missing file reads as an empty string rather than throwing.
            Assert.Equal("", GARRILORRibbon.ReadValueFromIni("ToolBarName", NewIni(null)));
        }

        [Fact]
        public void WritingReplacesTheKeyInAnyCaseOrAppendsItInUtf16()
        {
            // [SKIP] differs in case from the written key Skip. The expected lines show that
            // writing matches the key in any case and replaces the whole line, key spelling
            // included. Third is new, so it is appended at the end.
            var ini = NewIni("[First]=1\r\n[SKIP]=old\r\n");
            GARRILORRibbon.WriteorCreateValueAndIni(ini, "Skip", "new");
            GARRILORRibbon.WriteorCreateValueAndIni(ini, "Third", "3");
            // NewIni wrote UTF-8 without a byte order mark. These lines match only if the writer
            // rewrote the whole file, not just the changed line.
            Assert.Equal(new[] { "[First]=1", "[Skip]=new", "[Third]=3" }, File.ReadAllLines(ini, Encoding.Unicode));

            // Writing to a path with no file creates the file, and reading it back finds the
            // value.
            var created = NewIni(null);
            GARRILORRibbon.WriteorCreateValueAndIni(created, "Only", "x");
            Assert.Equal("x", GARRILORRibbon.ReadValueFromIni("Only", created));
        }
    }

    public class PathRuleTests
    {
        [Fact]
        public void UncPathLeavesPathsThatAreNoMappedDrivesAsTheyAre()
        {
            // UNC paths, slash paths and a bare drive with no backslash all come back as given.
            Assert.Equal(@"\\srv\share\a.rvt", GARRILORRibbon.GetUNCPath(@"\\srv\share\a.rvt"));
            Assert.Equal("/models/a.rvt", GARRILORRibbon.GetUNCPath("/models/a.rvt"));
            Assert.Equal("X:", GARRILORRibbon.GetUNCPath("X:"));
        }

        [Fact]
        public void ExtractFilenameNamesOnlyFilesThatExist()
        {
            // One real file, a.rvt, sits in a fresh folder. b.rvt and the path ending in a
            // backslash name nothing that exists, so both give an empty string.
            var folder = Path.Combine(Path.GetTempPath(), "extract-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(folder);
            File.WriteAllText(Path.Combine(folder, "a.rvt"), "");
            Assert.Equal("a.rvt", GARRILORRibbon.ExtractFilename(folder + "\\a.rvt"));
            Assert.Equal("", GARRILORRibbon.ExtractFilename(folder + "\\b.rvt"));
            Assert.Equal("", GARRILORRibbon.ExtractFilename(folder + "\\"));
            // Relative names resolve against the working directory. That is process-wide state,
            // which is one reason parallel runs are turned off for this assembly.
            Environment.CurrentDirectory = folder;
            Assert.Equal("a.rvt", GARRILORRibbon.ExtractFilename("a.rvt"));
            Assert.Equal("", GARRILORRibbon.ExtractFilename("b.rvt"));
        }
    }
}
