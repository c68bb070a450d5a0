/*
 * Drives frmCardReader against the simulated smart card. Each test builds an image with CardImage,
 * points SCARD_CARD at it and runs the reader thread's work synchronously, then checks saved files
 * and strListUser. Parallel runs are off because tests share SCARD_CARD and the current directory.
 * One test waits on the real background thread and one starts CardReaderHost.exe under mono.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using GARTENIA;
using Xunit;
using static GARTENIA.Tests.CardImage;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace GARTENIA.Tests
{
    public class CardReaderTests
    {
        /// <summary>
        /// With their 5-byte headers these two records take 30 + 13 = 43 bytes, where the byte
        /// offsets worked out below start.
        /// </summary>
        static readonly byte[] CardLevel = Join(Record(0x0002, 0, Data(25, 1)), Record(0x0005, 0, Data(8, 2)));

        // A generation-1 driver card in the order Read_DriverCard reads it.
        static readonly byte[] DriverCard = Join(CardLevel,
            Record(0x0501, 0, AppId(1, 10)), Record(0x0501, 1, Data(128, 3)),
            Record(0xC100, 0, Data(194, 4)), Record(0xC108, 0, Data(194, 5)),
            Record(0x0520, 0, Identification(143, "Mustermann", "Max")), Record(0x0520, 1, Data(128, 6)),
            Record(0x050E, 0, Data(4, 0)),
            Record(0x0504, 0, Data(500, 7)), Record(0x0504, 1, Data(128, 8)));

        /// <summary>
        /// Matches .ddd and .dlc alike in all subfolders; the Substring drops dir and the separator
        /// after it, leaving relative paths.
        /// </summary>
        static string[] Files(string dir)
        {
            return Directory.GetFiles(dir, "*.d??", SearchOption.AllDirectories).Select(f => f.Substring(dir.Length + 1)).ToArray();
        }

        [Fact]
        public void DriverCardGen1_SavesDddAndDlcAndWritesDownloadDate()
        {
            string dir = NewDir();
            frmCardReader form = Read(DriverCard, dir);

            string ddd = Directory.GetFiles(dir, "C_Mustermann_Max_*.ddd").Single();
            string dlc = Directory.GetFiles(dir, "C_Mustermann_Max_*.dlc").Single();
            // The .ddd repeats the image byte for byte, so records come back in image order; the
            // .dlc is the same bytes behind the two-byte 0x76 0x06 header.
            Assert.Equal(DriverCard, File.ReadAllBytes(ddd));
            Assert.Equal(Join(new byte[] { 0x76, 0x06 }, DriverCard), File.ReadAllBytes(dlc));
            Assert.Contains("Drivercard Nutzer:Max Mustermann", form.strListUser);
            Assert.Contains("New Dowload Datum: " + DateTime.Now.ToString("yyyy.MM.dd"), string.Join("\n", form.strListUser));
        }

        [Fact]
        public void DriverCardWithoutIdentification_NamesNoHolder()
        {
            // DriverCard without its two 0520 records, which begin at byte 589.
            frmCardReader form = Read(DriverCard.Take(589).Concat(DriverCard.Skip(589 + 5 + 143 + 5 + 128)).ToArray(), NewDir());

            // The 589 kept bytes are 43 of card level, 15 + 133 for 0501 and 199 for each of C100
            // and C108; skipping 5 + 143 + 5 + 128 = 281 removes both 0520 records, so no holder
            // is named, yet the download date is still written.
            Assert.DoesNotContain("Drivercard Nutzer:", string.Join("\n", form.strListUser));
            Assert.Contains("New Dowload Datum: " + DateTime.Now.ToString("yyyy.MM.dd"), string.Join("\n", form.strListUser));
        }

        [Fact]
        public void DriverCardGen2_ReadAsGen1And2_HoldsBothGenerations()
        {
            // In the simulated card, appendix 2 or 3 puts a record in generation 2, while 0006
            // stays a card level file whatever its appendix.
            byte[] image = Join(CardLevel, Record(0x0006, 2, Data(3, 9)),
                Record(0x0501, 0, AppId(1, 10)), Record(0x0520, 0, Identification(143, "Mustermann", "Max")),
                Record(0x0501, 2, AppId(1, 17)), Record(0x0501, 3, Data(64, 10)),
                Record(0x0520, 2, Identification(143, "Mustermann", "Max")), Record(0x0520, 3, Data(64, 11)),
                Record(0x0504, 2, Data(300, 12)), Record(0x0504, 3, Data(64, 13)));
            string dir = NewDir();
            frmCardReader form = Read(image, dir);

            Assert.Contains("2G Card", form.strListUser);
            Assert.Equal(image, File.ReadAllBytes(Directory.GetFiles(dir, "C_Mustermann_Max_*.ddd").Single()));
        }

        [Fact]
        public void WorkshopCard_NamesFirmAndHolder()
        {
            // Type 2 in the first byte of 0501 marks a workshop card; the 211-byte identification
            // holds firm, address, surname and first name at 65 + 36 × i, and the file name skips
            // the address.
            byte[] image = Join(CardLevel,
                Record(0x0501, 0, AppId(2, 11)), Record(0x0501, 1, Data(128, 3)),
                Record(0x0520, 0, Identification(211, "Werkstatt", "Hauptstr 1", "Schmidt", "Anna")), Record(0x0520, 1, Data(128, 4)));
            string dir = NewDir();
            frmCardReader form = Read(image, dir);

            Assert.Contains("Nutzer:Anna Schmidt", form.strListUser);
            Assert.Equal(image, File.ReadAllBytes(Directory.GetFiles(dir, "WC_Werkstatt_Schmidt_Anna_*.ddd").Single()));
        }

        // Reads a generation-2 card of cardType with "Gen 2" chosen; the one .ddd named like pattern holds the card level and gen2 whole.
        static void ReadGen2Alone_SavesCardLevelAndGeneration2(int cardType, byte[] gen2, string pattern)
        {
            byte[] cardLevel = Join(CardLevel, Record(0x0006, 2, Data(3, 9)));
            string dir = NewDir();
            UseCard(Join(cardLevel, Record(0x0501, 0, AppId(cardType, 10)), gen2));
            frmCardReader form = Open(dir);
            ((RadioButton)form.Controls.Find("RBGen2", true)[0]).Checked = true;
            // The choice is set after Open has shown the form, so it is in place when RunThread
            // reads; the expected file leaves out the card's generation-1 0501 record.
            form.RunThread();

            Assert.Equal(Join(cardLevel, gen2), File.ReadAllBytes(Directory.GetFiles(dir, pattern).Single()));
        }

        [Fact]
        public void WorkshopCardGen2_ReadAsGen2Alone_NamesFirmAndHolderAndReadsWholeFiles()
        {
            byte[] gen2 = Join(Record(0x0501, 2, AppId(2, 17)), Record(0x0501, 3, Data(64, 3)),
                Record(0x0520, 2, Identification(211, "Werkstatt", "Hauptstr 1", "Schmidt", "Anna")), Record(0x0520, 3, Data(64, 4)),
                Record(0x0524, 2, Data(362, 5)), Record(0x0524, 3, Data(64, 6)));
            ReadGen2Alone_SavesCardLevelAndGeneration2(2, gen2, "WC_Werkstatt_Schmidt_Anna_*.ddd");
        }

        [Fact]
        public void CompanyCardGen2_ReadAsGen2Alone_SavesOnlyGeneration2()
        {
            byte[] gen2 = Join(Record(0x0501, 2, AppId(4, 5)), Record(0x0501, 3, Data(64, 3)),
                Record(0x0520, 2, Identification(139, "Spedition")), Record(0x0520, 3, Data(64, 4)),
                Record(0x050D, 2, Data(100, 5)), Record(0x050D, 3, Data(64, 6)));
            ReadGen2Alone_SavesCardLevelAndGeneration2(4, gen2, "C_CompanyCard_*.ddd");
        }

        [Fact]
        public void ControlCardGen2_ReadAsGen1And2_ReadsControlFiles()
        {
            // A type 3 card with a signed 050C in both generations and identification only in
            // generation 2.
            byte[] image = Join(CardLevel, Record(0x0006, 2, Data(3, 9)),
                Record(0x0501, 0, AppId(3, 5)), Record(0x050C, 0, Data(200, 3)), Record(0x050C, 1, Data(128, 4)),
                Record(0x0501, 2, AppId(3, 5)), Record(0x0520, 2, Identification(211, "Kontrollbehoerde")),
                Record(0x050C, 2, Data(200, 5)), Record(0x050C, 3, Data(64, 6)));
            string dir = NewDir();
            Read(image, dir);

            // No saved path may carry the company-card name; the whole image must come back under
            // C_UnkownControlCard.
            Assert.DoesNotContain("CompanyCard", string.Join("\n", Files(dir)));
            Assert.Equal(image, File.ReadAllBytes(Directory.GetFiles(dir, "C_UnkownControlCard_*.ddd").Single()));
        }

        [Fact]
        public void UnknownCardType_SavesNothing()
        {
            string dir = NewDir();
            // Type 9 is none of the types 1 to 4 the other tests use, and no file may be saved.
            frmCardReader form = Read(Join(CardLevel, Record(0x0501, 0, AppId(9, 10))), dir);

            Assert.Contains("Unkowen Cardtype", form.strListUser);
            Assert.Empty(Files(dir));
        }

        [Fact]
        public void MissingCardReaderTool_Stops()
        {
            UseCard(DriverCard);
            frmCardReader form = Open(NewDir());
            // A fresh empty folder, so CardReaderTool cannot be found under the application path.
            form.sAppPath = NewDir();
            form.RunThread();

            Assert.Contains("CardReaderTool not found!", form.strListUser);
        }

        [Fact]
        public void NoCard_SecondClickStopsTheSearch()
        {
            // An empty SCARD_CARD makes ActivateCard in the simulated reader fail, so no read
            // succeeds and only the second click can end the search.
            Environment.SetEnvironmentVariable("SCARD_CARD", "");
            frmCardReader form = Open(NewDir());
            form.bStartRun = form.bTh_Run = false;
            Button button = (Button)form.Controls.Find("ButStartReader", true)[0];
            button.PerformClick();
            // Allows up to 100 × 100 ms = 10 s for the thread to report it runs, then up to 15 s
            // after the second click for it to end.
            for (int i = 0; i < 100 && !form.bTh_isRun; i++) System.Threading.Thread.Sleep(100);
            button.PerformClick();
            for (int i = 0; i < 150 && form.bTh_isRun; i++) System.Threading.Thread.Sleep(100);

            Assert.False(form.bTh_isRun);
        }

        [Fact]
        public void DddAlone_LeavesOnlyTheDdd()
        {
            string dir = NewDir();
            Read(DriverCard, dir, "/S:2");

            // The anchored pattern also means the .ddd sits in dir itself, not under EU, and that
            // no .dlc is left.
            Assert.Matches(@"^C_Mustermann_Max_[\d_-]+\.ddd$", Files(dir).Single());
        }

        [Fact]
        public void DlcAlone_LeavesOnlyTheDlc()
        {
            string dir = NewDir();
            Read(DriverCard, dir, "/S:1");

            Assert.Matches(@"^C_Mustermann_Max_[\d_-]+\.dlc$", Files(dir).Single());
        }

        [Fact]
        public void PublicCalls_ReadTheCard()
        {
            UseCard(DriverCard);
            frmCardReader form = Open(NewDir());
            form.Start_Reader(false);
            string sMeldung = "";

            Assert.Equal(1, form.TrySetFile(ref sMeldung));
            Assert.Equal("Card Found", sMeldung);
            byte[] activity = Data(500, 7);
            form.ReadDriverActivity();
            // Only the first 484 of the 500 bytes of 0504 are compared.
            Assert.Equal(activity.Take(484), form.CardDataList.Last().pByteBuffer.Take(484));
            form.SelReadDriverBig("Driver_Activity_Data", "0504", 100, 400, 120, ref sMeldung);
            // Offset 100 with length 400 covers bytes 100 to 499, the 400 that Skip(100) leaves of
            // the 500.
            Assert.Equal(activity.Skip(100), form.CardDataList.Last().pByteBuffer);
            // The image holds a signature record (appendix 1) for 0504 but none for 050E, for
            // which the simulated card answers the signature request with 6A 88.
            Assert.Equal(1, form.MakeSigGNSSPlaces("0504"));
            Assert.Equal(0, form.MakeSigGNSSPlaces("050E"));
        }

        [Fact]
        public void CommandLine_ReadsByItselfAndWritesInfoOut()
        {
            UseCard(DriverCard);
            string dir = NewDir();
            // Under mono C:\ is no drive: the container folder comes from the registry setting ContainerPath.
            string container = NewDir();
            Directory.CreateDirectory(Path.Combine(container, "EU"));
            string registry = NewDir();
            // Mono keeps its emulated registry as folders under MONO_REGISTRY_PATH, with a
            // values.xml per key.
            string key = Path.Combine(registry, "LocalMachine", "software", "gartenia", "tachograph");
            Directory.CreateDirectory(key);
            File.WriteAllText(Path.Combine(key, "values.xml"), "<values><value name=\"ContainerPath\" type=\"string\">" + container + "</value></values>");
            // /F: names the output folder; /S:3 asks for both files, where /S:1 and /S:2 above
            // keep one each.
            ProcessStartInfo info = new ProcessStartInfo("mono", "\"" + Path.Combine(AppDir, "CardReaderHost.exe") + "\" /F:" + dir + " /S:3");
            info.UseShellExecute = false;
            info.EnvironmentVariables["MONO_REGISTRY_PATH"] = registry;
            Process process = Process.Start(info);
            Assert.True(process.WaitForExit(120000));

            Assert.Equal(0, process.ExitCode);
            string[] lines = File.ReadAllLines(Path.Combine(dir, "InfoOut.txt"));
            // Line one names the .ddd under dir\EU, line two the .dlc in dir, each after a DDD: or
            // DLC: prefix that Substring(4) strips; the paths use backslashes even under mono.
            Assert.StartsWith("DDD:" + dir + "\\EU\\C_Mustermann_Max_", lines[0]);
            Assert.StartsWith("DLC:" + dir + "\\C_Mustermann_Max_", lines[1]);
            Assert.True(File.Exists(lines[0].Substring(4)));
            Assert.True(File.Exists(lines[1].Substring(4)));
        }
    }
}
