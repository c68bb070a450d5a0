/*
 * Runs the built CardContainerEncoder.exe under mono as a separate process and judges it by its
 * exit code and by the files left in a fresh folder. A container here is 0x76 0x06 followed by
 * card records built with CardImage, and the encoder given one with /F= is expected to rename it
 * after the holder in its 0520 record.
 */
using System.Diagnostics;
using System.IO;
using System.Linq;
using Xunit;
using static GARTENIA.Tests.CardImage;

namespace GARTENIA.Tests
{
    public class CardContainerEncoderTests
    {
        static int Encode(string args)
        {
            ProcessStartInfo info = new ProcessStartInfo("mono", "\"" + Path.Combine(AppDir, "CardContainerEncoder.exe") + "\" " + args);
            info.UseShellExecute = false;
            Process process = Process.Start(info);
            process.WaitForExit();
            return process.ExitCode;
        }

        [Theory]
        [InlineData("Mustermann", "Mustermann")]
        [InlineData("Muster/mann", "Muster_mann")]
        public void Container_IsRenamedAfterTheHolder(string surname, string inFileName)
        {
            string dir = NewDir();
            string file = Path.Combine(dir, "card.dlc");
            File.WriteAllBytes(file, Join(new byte[] { 0x76, 0x06 }, Record(0x0501, 0, AppId(1, 10)),
                Record(0x0520, 0, Identification(143, surname, "Max"))));

            Assert.Equal(1, Encode("/F=" + file));
            // Single also requires card.dlc itself to be gone, and the slash in the surname must
            // come out as an underscore in the new name.
            Assert.Matches(@"/C_" + inFileName + @"_Max_\d{4}-\d\d-\d\d_\d\d-\d\d-\d\d\.dlc$", Directory.GetFiles(dir).Single());
        }

        [Fact]
        public void WithoutFile_ExitsZero()
        {
            string dir = NewDir();
            File.WriteAllBytes(Path.Combine(dir, "card.dlc"), new byte[] { 0x76, 0x06 });

            Assert.Equal(0, Encode(""));
            Assert.True(File.Exists(Path.Combine(dir, "card.dlc")));
        }
    }
}
