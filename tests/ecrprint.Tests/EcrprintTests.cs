using System.IO;
using Xunit;

namespace ecrprint.Tests
{
    public class EcrprintTests
    {
        private static Rig WithDevice()
        {
            Rig r = new Rig();
            r.StartDevice();
            return r;
        }

        private const string Setup = "<setup><port>COM1</port><speed>9600</speed>";

        [Fact]
        public void WritesOneReplyLinePerInputLine()
        {
            using Rig r = WithDevice();
            // The S fields are kind 0, name, group A, price 12.50, quantity 2.000, Macedonian 1
            // and oil 0. The "." line is expected to give an empty line in each reply file and
            // nothing on the tape.
            r.Write("ecrprint.in", " S0\tМлеко\tA\t12.50\t2.000\t1\t0\n.\n R\n TG\t100.00\n TG\t5.00\n");
            r.Run();
            // The R reply is receipt number 1, a tab, and the unpaid sum 12.50 × 2.000 = 25.00.
            // The second TG finds the receipt already closed by the first TG, so the device's
            // refusal text becomes its line.
            Assert.Equal(new[] { "", "", "1\t25.00", "", "no receipt open" }, r.Lines("ecrprint.out"));
            // Status byte 1 is 0x80 plus 0x01 while a receipt is open and plus 0x02 once the day
            // is open. That gives 131 before the paying TG and 130 after it. The refusal adds 0x01
            // to byte 0, giving 129.
            Assert.Equal(new[] { "128, 131, 128, 128, 128, 128", "", "128, 131, 128, 128, 128, 128",
                "128, 130, 128, 128, 128, 128", "129, 130, 128, 128, 128, 128" }, r.Lines("ecrprint.err"));
            Assert.Equal(new[] { "0, STATUS_OK", "", "0, STATUS_OK", "0, STATUS_OK", "1, STATUS_COMMAND_REFUSED" }, r.Lines("ecrprint.rs"));
            Assert.Equal("FISCAL RECEIPT 1\nМлеко  A  12.50 x 2.000 = 25.00  MK\nRECEIPT TOTALS\nTOTAL 25.00\nCASH 100.00\nREFUSED T: no receipt open\n", r.Tape());
        }

        [Fact]
        public void ReadsInputFileFromArgumentElseFromSetting()
        {
            using Rig r = WithDevice();
            r.Write("ecrprint.in", " X\n");
            r.Write("other.in", " Nfirst\n");
            r.Run("other.in");
            r.Write("ecrprint.xml", Setup + "<defaultInputFileName>third.in</defaultInputFileName></setup>");
            r.Write("third.in", " Nthird\n");
            r.Run();
            // ecrprint.in is never read: its X would have printed "X REPORT" on the tape.
            Assert.Equal("first\nthird\n", r.Tape());
        }

        [Fact]
        public void StopOnFailEndsAtFirstRefusedCommand()
        {
            using Rig r = WithDevice();
            r.Write("ecrprint.xml", Setup + "<stopOnFail>true</stopOnFail></setup>");
            r.Write("ecrprint.in", " Nbefore\n TG\t1.00\n Nafter\n");
            r.Run();
            // Only the reply to "Nbefore" is written. The refused TG leaves no line in either
            // file, and "Nafter" never reaches the tape.
            Assert.Equal(new[] { "" }, r.Lines("ecrprint.out"));
            Assert.Equal(new[] { "0, STATUS_OK" }, r.Lines("ecrprint.rs"));
            Assert.DoesNotContain("after", r.Tape());
        }

        [Theory]
        [InlineData(null, "ecrprint.xml")]
        [InlineData("<setup><speed>9600</speed></setup>", "Invalid xml setting - \"/setup/port\" = \"does not exists\"")]
        [InlineData("<setup><port>COM1</port><speed>abc</speed></setup>", "Invalid xml setting - \"/setup/speed\" = \"abc\"")]
        [InlineData(Setup + "<defaultInputFileName></defaultInputFileName></setup>", "Invalid xml setting - \"/setup/defaultInputFileName\" = \"\"")]
        [InlineData(Setup + "<defaultInputFileName>none.in</defaultInputFileName></setup>", "File not found - ")]
        [InlineData("<setup><port>COM9</port><speed>9600</speed></setup>", "No such file or directory")]
        public void SettingsErrorLeavesMessageAndEmptyFiles(string xml, string message)
        {
            using Rig r = new Rig();
            if (xml == null) r.Delete("ecrprint.xml"); else r.Write("ecrprint.xml", xml);
            r.Write("ecrprint.in", " X\n");
            Assert.Contains(message, r.Run().Output);
            // Lines throws if a file is missing, so each error case also requires all three reply
            // files to exist and be empty.
            foreach (string name in new[] { "ecrprint.out", "ecrprint.err", "ecrprint.rs" }) Assert.Empty(r.Lines(name));
        }

        [Fact]
        public void PrintsVersionsAndHintsAtMissingDll()
        {
            using Rig r = new Rig();
            Assert.StartsWith("Ecr DLL Version: 1.0.0.0\nEcr EXE Version: 1.0.0.0\n", r.Run().Output);
            // Removing the library from the rig's own copy makes the run end with exit code 1 and
            // the hint.
            r.Delete("Accent.Ecr.dll");
            var (output, exitCode) = r.Run();
            Assert.StartsWith("Please make sure the DLL is in the same folder - ", output);
            Assert.Equal(1, exitCode);
        }
    }
}
