/*
 * Drives a smart card session through PCSReader.SCard.Transmit: Read_Master selects and reads
 * identification files, decides the card generation and type, dispatches to the matching Read_*
 * routine, then calls Make_DDD and moves the resulting DDD and DLC files. SetFile and ExeCommand
 * send one command each and report 1 only for an answer of exactly the two bytes 90 00.
 * MakeSignatur and MakeSigGNSSPlaces run a two-step command pair with retries. Records gather in
 * the shared CardDataList, while iCardType and iSigType, set in Read_Master, steer the signature
 * helpers. MakeDTByByte4, MakeByte4ByDateTime and ToHex convert between big-endian four-byte
 * second counts, DateTime and hex text.
 */
namespace GARTENIA
{
    using System;
    using System.Globalization;
    using System.IO;
    using System.Linq;
    using System.Management;
    using System.Runtime.CompilerServices;
    using System.Security;
    using System.Text;
    using System.Threading;
    using System.Windows.Forms;
    using GARTENIA.Tacho;

    public partial class frmCardReader : Form
    {
        /// <summary>
        /// Runs the whole card session and normally returns the Make_DDD result, or -1 to -4 when
        /// one of the first two file reads fails; in parameter mode with bFoundA, bFoundF or
        /// bParamHidden set it ends the process instead of returning.
        /// </summary>
        public int Read_Master()
        {
            int Ret = 0;
            // iIstWork and iSollWork are written as the steps pass; the values before 80 do not
            // rise in order.
            iIstWork = 0;
            iSollWork = 9;
            // Lines are inserted at index 0 in both strListUser and strListDebug, so the newest
            // line always comes first.
            strListUser.Insert(0, "Lese Karte");
            // Cleared so that records from an earlier card do not stay in the list this session
            // fills.
            CardDataList.Clear();

            // bSend holds one outgoing command at a time and is zeroed before reuse; bRead is a 32
            // KiB answer buffer cleared before each read.
            byte[] bSend = new byte[512];
            MemSetBuffer(ref bSend, 0, 512);
            byte[] bRead = new byte[32 * 1024];
            MemSetBuffer(ref bRead, 0, 32 * 1024);
            int iLen = 0;
            int iRetLaen = 0;
            string sRet = "";
            string sMeldung = "";
            stCardMemory sData;
            Int32 iDataSize = 300;
            Int32 iReadSize = 25;
            strListDebug.Insert(0, "Sel ICC");
            iDataSize = 300;
            iReadSize = 25;
            // SetFile returns only 1 or -1, so Ret < 1 below means the select of file 0002 failed.
            Ret = SetFile("0002", ref iRetLaen, ref sRet, ref sMeldung);
            iIstWork = 1;
            if (Ret < 1)
            {
                strListUser.Insert(0, "Fehler beim lesen 0002");
                strListDebug.Insert(0, "Error Read Card");
                // Each early exit calls KillByBBCardReader and returns its own code: -1 and -3 for
                // a failed select of 0002 or 0005, -2 and -4 for a failed read.
                KillByBBCardReader();
                return -1;
            }

            iIstWork = 4;
            // After the failure return above Ret can only be 1 here, so this branch always runs.
            if (Ret == 1)
            {
                sMeldung = "";
                iReadSize = 25;
                MemSetBuffer(ref bRead, 0, 32 * 1024);
                iDataSize = 300;
                sRet = "00 00";
                strListDebug.Insert(0, "Read ICC");
                // Asks for iReadSize bytes from offset 0; iDataSize is passed by ref and
                // afterwards serves as the number of bytes copied and as uiByteSize.
                Ret = ReadFileSep(0, ref iReadSize, ref bRead, ref iDataSize, ref sRet, ref sMeldung);
                if (Ret < 1)
                {
                    strListUser.Insert(0, "Fehler beim lesen 0002");
                    strListDebug.Insert(0, "Error Read Card");
                    KillByBBCardReader();
                    return -2;
                }
                iIstWork = 5;
                sData = new stCardMemory();
                sData.Clear();
                sData.EFName = "EF_ICC";
                // iDDDIndex holds the file ID as a number: hex 0002 parses to 2, and 0005 below to
                // 5.
                sData.iDDDIndex = Int32.Parse("0002", System.Globalization.NumberStyles.HexNumber);
                sData.uiSollSize = 25;
                sData.uiByteSize = 0;
                sData.pByteBuffer = new byte[25];
                MemSetBuffer(ref sData.pByteBuffer, 0, 25);

                if (Ret > 0)
                {
                    for (int i = 0; i < iDataSize; i++)
                    {
                        sData.pByteBuffer[i] = bRead[i];
                    }
                    // uiByteSize takes the count left in iDataSize, kept beside the expected 25 in
                    // uiSollSize.
                    sData.uiByteSize = (uint)iDataSize;
                    strListDebug.Insert(0, "Read ICC io :" + sData.uiByteSize.ToString());
                }
                else
                {
                    strListDebug.Insert(0, "Read ICC No io :");
                }
                CardDataList.Add(sData);
                iIstWork = 2;
            }
            StopBBCardReader();

            iDataSize = 300;
            iReadSize = 25;
            strListDebug.Insert(0, "Sel IC");
            Ret = SetFile("0005", ref iRetLaen, ref sRet, ref sMeldung);
            iIstWork = 3;
            if (Ret < 1)
            {
                strListUser.Insert(0, "Fehler beim lesen 0005");
                strListDebug.Insert(0, "Error Read Card");
                KillByBBCardReader();
                return -3;
            }

            iIstWork = 7;
            if (Ret == 1)
            {
                sMeldung = "";
                // The IC file is read with an expected size of 8 bytes instead of 25.
                iReadSize = 8;
                MemSetBuffer(ref bRead, 0, 32 * 1024);
                iDataSize = 300;
                sRet = "00 00";
                strListDebug.Insert(0, "Read IC");
                Ret = ReadFileSep(0, ref iReadSize, ref bRead, ref iDataSize, ref sRet, ref sMeldung);
                if (Ret < 1)
                {
                    strListUser.Insert(0, "Fehler beim lesen 0005");
                    strListDebug.Insert(0, "Error Read Card");
                    KillByBBCardReader();
                    return -4;
                }
                iIstWork = 8;
                sData = new stCardMemory();
                sData.Clear();
                sData.EFName = "EF_IC";
                sData.iDDDIndex = Int32.Parse("0005", System.Globalization.NumberStyles.HexNumber);
                sData.uiSollSize = 8;
                sData.uiByteSize = 0;
                sData.pByteBuffer = new byte[8];
                MemSetBuffer(ref sData.pByteBuffer, 0, 8);
                if (Ret > 0)
                {
                    for (int i = 0; i < iDataSize; i++)
                    {
                        sData.pByteBuffer[i] = bRead[i];
                    }
                    sData.uiByteSize = (uint)iDataSize;
                    strListDebug.Insert(0, "Read IC io :" + sData.uiByteSize.ToString());
                }
                else
                {
                    strListDebug.Insert(0, "Read IC No io :");
                }
                CardDataList.Add(sData);
                iIstWork = 4;
            }

            iDataSize = 300;
            iReadSize = 25;
            strListDebug.Insert(0, "Sel Generation");
            // Generation probe: b2G is only assigned when the select of 0006 succeeds; a failed
            // select leaves it as it was.
            Ret = SetFile("0006", ref iRetLaen, ref sRet, ref sMeldung);
            if (Ret == 1)
            {
                sMeldung = "";
                iReadSize = 8;
                MemSetBuffer(ref bRead, 0, 32 * 1024);
                iDataSize = 300;
                sRet = "00 00";
                strListDebug.Insert(0, "Read 0006 2G");
                // ReadDriverFile gets the label 2G_0006, file 0006 and size 300; a result below 1
                // makes b2G false, anything else makes it true.
                Ret = ReadDriverFile("2G_0006", "0006", 300, ref sMeldung);
                if (Ret < 1)
                {
                    strListUser.Insert(0, "1G Card");
                    strListDebug.Insert(0, "1G Card");
                    b2G = false;
                }
                else
                {
                    sData = CardDataList.Last();
                    sData.uiSollSize = 3;
                    strListUser.Insert(0, "2G Card");
                    strListDebug.Insert(0, "2G Card");
                    b2G = true;
                }
            }
            iIstWork = 5;

            // Builds a command in bytes 0 to 10; iLen is 11, so byte 11, set to zero, is not sent.
            MemSetBuffer(ref bSend, 0, 512);
            bSend[0] = 0x00;
            bSend[1] = 0xA4;
            bSend[2] = 0x04;
            bSend[3] = 0x0C;
            bSend[4] = 0x06;
            bSend[5] = 0xFF;
            bSend[6] = 0x54;
            bSend[7] = 0x41;
            bSend[8] = 0x43;
            bSend[9] = 0x48;
            bSend[10] = 0x4F;
            bSend[11] = 0x00;

            sRet = "";
            sMeldung = "";
            iLen = 11;
            strListDebug.Insert(0, "Tacho Autetificierung");
            // The ExeCommand result is not checked; the read goes on either way.
            Ret = ExeCommand(bSend, iLen, ref sRet, ref sMeldung);
            sMeldung = "";
            iIstWork = 11;

            iDataSize = 300;
            iReadSize = 25;
            strListDebug.Insert(0, "Sel DF Tachoraph");
            // Because SetFile returns 1 or -1, Ret >= 0 means success; only the debug line differs
            // between the two outcomes.
            Ret = SetFile("0500", ref iRetLaen, ref sRet, ref sMeldung);
            if (Ret >= 0)
            {
                strListDebug.Insert(0, "Sel DF Tachoraph io");
            }
            else
            {
                strListDebug.Insert(0, "Sel DF Tachoraph not io");
            }
            iIstWork = 12;
            iIstWork = 6;
            iDataSize = 300;
            iReadSize = 25;
            strListDebug.Insert(0, "Sel Application_Identification CardType");
            // If this select fails, the read is skipped and iCardType keeps the value it already
            // had.
            Ret = SetFile("0501", ref iRetLaen, ref sRet, ref sMeldung);
            if (Ret == 1)
            {
                sMeldung = "";
                iReadSize = 2;
                MemSetBuffer(ref bRead, 0, 32 * 1024);
                iDataSize = 300;
                sRet = "00 00";
                strListDebug.Insert(0, "Read Application_Identification CardType");
                Ret = ReadFileSep(0, ref iReadSize, ref bRead, ref iDataSize, ref sRet, ref sMeldung);
                iIstWork = 14;
                // Only the first of the two bytes read is used as the card type.
                iCardType = bRead[0];
            }
            iIstWork = 7;
            MakeWorkDir(sWorkPath);
            // iSigType starts at 0 and is set to 1 or 2 right before each generation-specific
            // read, because MakeSignatur and MakeSigGNSSPlaces pick a command byte from it.
            iSigType = 0;
            // The same pattern repeats for all four card types: on a 2G card each checked radio
            // button triggers its read, and RBGen1_2 runs the first- and second-generation reads
            // in that order with a 500 ms pause, so Ret holds the later result; on a non-2G card
            // SetRBOnlyGen1 is set and only the first-generation read runs.
            switch (iCardType)
            {
                case (int)Equipment.DriverCard:
                    sMeldung = "Drivercard";
                    if (b2G)
                    {
                        if (RBGen1.Checked)
                        {
                            iSigType = 1;
                            Ret = Read_DriverCard();
                        }

                        if (RBGen2.Checked)
                        {
                            iSigType = 2;
                            Ret = Read_DriverCard2G();
                        }

                        if (RBGen1_2.Checked)
                        {
                            iSigType = 1;
                            Ret = Read_DriverCard();
                            Thread.Sleep(500);
                            iSigType = 2;
                            Ret = Read_DriverCard2G();
                        }

                    }
                    else
                    {
                        // SetRBOnlyGen1 stays true until it is cleared after the files have been
                        // handled further down.
                        SetRBOnlyGen1 = true;
                        Ret = Read_DriverCard();
                    }
                    break;
                case (int)Equipment.WorkshopCard:
                    sMeldung = "Workshopcard";
                    if (b2G)
                    {
                        if (RBGen1.Checked)
                        {
                            iSigType = 1;
                            Ret = Read_WorkshopCard();
                        }

                        if (RBGen2.Checked)
                        {
                            iSigType = 2;
                            Ret = Read_WorkshopCard2G();
                        }

                        if (RBGen1_2.Checked)
                        {
                            iSigType = 1;
                            Ret = Read_WorkshopCard();
                            Thread.Sleep(500);
                            iSigType = 2;
                            Ret = Read_WorkshopCard2G();
                        }

                    }
                    else
                    {
                        SetRBOnlyGen1 = true;
                        Ret = Read_WorkshopCard();
                    }
                    break;
                case (int)Equipment.CompanyCard:
                    sMeldung = "Companycard";
                    if (b2G)
                    {
                        if (RBGen1.Checked)
                        {
                            iSigType = 1;                            
                            Ret = Read_CompanyCard();
                        }

                        if (RBGen2.Checked)
                        {
                            iSigType = 2;
                            Ret = Read_CompanyCard2G();
                        }

                        if (RBGen1_2.Checked)
                        {
                            iSigType = 1;
                            Ret = Read_CompanyCard();
                            Thread.Sleep(500);
                            iSigType = 2;
                            Ret = Read_CompanyCard2G();
                        }

                        
                    }
                    else
                    {
                        SetRBOnlyGen1 = true;
                        Ret = Read_CompanyCard();
                    }
                    break;
                case (int)Equipment.ControlCard:
                    sMeldung = "Controlcard";
                    if (b2G)
                    {
                        if (RBGen1.Checked)
                        {
                            iSigType = 1;
                            Ret = Read_ControlCard();
                        }

                        if (RBGen2.Checked)
                        {
                            iSigType = 2;
                            Ret = Read_ControlCard2G();
                        }

                        if (RBGen1_2.Checked)
                        {
                            iSigType = 1;
                            Ret = Read_ControlCard();
                            Thread.Sleep(500);
                            iSigType = 2;
                            Ret = Read_ControlCard2G();
                        }

                    }
                    else
                    {
                        SetRBOnlyGen1 = true;
                        Ret = Read_ControlCard();
                    }

                    break;
                default:
                    sMeldung = "unkown Card";
                    // Any other type byte only logs through NOCard, which returns -1; the method
                    // still goes on to Make_DDD.
                    Ret = NOCard();
                    break;
            }
            iIstWork = 8;
            iIstWork = 80;
            iSollWork = 100;

            WriteLog("Stop_Reader", 0);
            // Stop_Reader runs only when bReaderActivateCard is set, and always before Make_DDD.
            if (bReaderActivateCard)
            {
                Ret = Stop_Reader();
            }           

            WriteLog("s Make_DDD", 0);
            // Ret is last assigned here, so a normal return from this method yields the Make_DDD
            // result; the 2 s sleep follows before sDDDFile and sDLCFile are inspected.
            Ret = Make_DDD();
            Thread.Sleep(2000);
            WriteLog("e Make_DDD", 0);
            sMeldung = "";
            iIstWork = iSollWork;
            // The DDD report comes in two blocks with the same checks, first the directory and
            // then the file name.
            if (sDDDFile.Length > 0)
            {
                if (File.Exists(sDDDFile) == true)
                {
                    strListUser.Insert(0, "");
                    string sFilePath = Path.GetDirectoryName(sDDDFile);
                    strListDebug.Insert(0, "DDD SavePath:" + sFilePath);
                    strListUser.Insert(0, "DDD Directory:" + sFilePath);
                    iIstWork = 90;
                }
            }
            if (sDDDFile.Length > 0)
            {
                if (File.Exists(sDDDFile) == true)
                {
                    string sFileName = Path.GetFileName(sDDDFile);
                    strListDebug.Insert(0, "DDD File:" + sFileName);
                    strListUser.Insert(0, "DDD Datei:" + sFileName);
                }
            }
            if (sDLCFile.Length > 0)
            {
                if (File.Exists(sDLCFile) == true)
                {
                    // Only a DLC path containing EU is moved into sWorkPath; an existing file of
                    // the same name there is deleted before MyMove is called.
                    if (sDLCFile.IndexOf("EU") >= 0)
                    {
                        string sFileName = Path.GetFileName(sDLCFile);
                        string sTmpfile = sWorkPath + "\\" + sFileName;
                        if (File.Exists(sTmpfile))
                        {
                            File.Delete(sTmpfile);
                        }
                        MyMove(sDLCFile, sTmpfile);
                        if (RB_DLC.Checked)
                        {
                            // nur DLC soll gespeichert werden löscht DDD
                            WriteLog("Delete sDDDFile by nur DLC", 0);
                            if (File.Exists(sDDDFile))
                            {
                                File.Delete(sDDDFile);
                            }
                        }
                        // sDLCFile is repointed to the moved file, so the report lines and the
                        // later move use the new location.
                        sDLCFile = sTmpfile;
                    }
                    strListUser.Insert(0, "");
                    // For a DLC path without EU the file stays where it is and only its directory
                    // is reported.
                    string sFilePath = Path.GetDirectoryName(sDLCFile);
                    strListDebug.Insert(0, "DLC SavePath:" + sFilePath);
                    strListUser.Insert(0, "DLC Directory:" + sFilePath);
                    iIstWork = 95;
                }
            }
            if (sDLCFile.Length > 0)
            {
                if (File.Exists(sDLCFile) == true)
                {
                    string sFileName = Path.GetFileName(sDLCFile);
                    strListDebug.Insert(0, "DLC File:" + sFileName);
                    strListUser.Insert(0, "DLC Datei:" + sFileName);
                }
            }
            // The removal prompt is logged and shown before the files are moved to sUserWorkPath.
            WriteLog("Bitte Karte entnehmen.", 0);
            strListDebug.Insert(0, "");
            strListDebug.Insert(0, "Bitte Karte entnehmen.");
            strListDebug.Insert(0, "");
            strListUser.Insert(0, "");
            strListUser.Insert(0, "Bitte Karte entnehmen.");
            strListUser.Insert(0, "");

            iIstWork = 100;
            Thread.Sleep(500);
            // Resets the flag set for non-2G cards in the switch above.
            SetRBOnlyGen1 = false;
            WriteLog("File Work |" + sWorkPath + "|", 0);
            WriteLog("File Save |" + sUserWorkPath + "|", 0);
            // Paths are compared after Trim and ToUpper, so paths that differ only in case or
            // surrounding spaces count as equal and nothing is moved.
            if (sWorkPath.Trim().ToUpper() != sUserWorkPath.Trim().ToUpper())
            {
                WriteLog("sWorkPath != sUserWorkPath", 0);
                WriteLog("File Work |" + sWorkPath.Trim().ToUpper() + "|", 0);
                WriteLog("File Save |" + sUserWorkPath.Trim().ToUpper() + "|", 0);
                string sTmp = "";
                string sPath = "";
                // Both directories must exist; otherwise nothing is moved and sWorkPath keeps its
                // value for the InfoOut file below.
                if (Directory.Exists(sWorkPath) && Directory.Exists(sUserWorkPath))
                {
                    WriteLog("Move ddd", 0);
                    if (sDDDFile.Length > 0)
                    {
                        if (File.Exists(sDDDFile) == true)
                        {
                            try
                            {
                                // The DDD goes into an EU subfolder of sUserWorkPath, created when
                                // missing; the DLC below goes into sUserWorkPath itself.
                                sPath = sUserWorkPath + "\\EU";
                                WriteLog("Move ddd 1", 0);
                                if (Directory.Exists(sPath) == false)
                                {
                                    Directory.CreateDirectory(sPath);
                                }
                                WriteLog("Move ddd 2", 0);
                                sTmp = sPath + "\\" + Path.GetFileName(sDDDFile);
                                WriteLog("Move ddd 3", 0);
                                WriteLog("Move ddd 4", 0);
                                if (sDDDFile != sTmp)
                                {
                                    if (File.Exists(sDDDFile))
                                    {
                                        // File.Copy without overwrite throws if the target already
                                        // exists; the catch logs it and the source stays put. The
                                        // source is deleted only once the copy is seen on disk.
                                        File.Copy(sDDDFile, sTmp);
                                        WriteLog("Move ddd 5", 0);
                                        if (File.Exists(sTmp))
                                        {
                                            if (File.Exists(sDDDFile))
                                            {
                                                File.Delete(sDDDFile);
                                            }
                                        }
                                        WriteLog("Move ddd 6", 0);
                                        sDDDFile = sTmp;
                                        WriteLog("Move ddd 7", 0);
                                    }
                                }
                            }
                            catch (Exception ex)
                            {
                                WriteLog("Move ddd catch \r\n" + ex.Message, 0);
                            }
                        }
                    }
                    WriteLog("ENDE Move ddd", 0);
                    WriteLog("Move dlc", 0);
                    if (sDLCFile.Length > 0)
                    {
                        if (File.Exists(sDLCFile) == true)
                        {
                            try
                            {
                                // Same copy-then-delete sequence as for the DDD file, with the
                                // same handling of an existing target.
                                sTmp = sUserWorkPath + "\\" + Path.GetFileName(sDLCFile);
                                WriteLog("Move dlc 1", 0);

                                WriteLog("Move dlc 2", 0);
                                if (sDLCFile != sTmp)
                                {
                                    if (File.Exists(sDLCFile))
                                    {
                                        File.Copy(sDLCFile, sTmp);
                                        WriteLog("Move dlc 3", 0);
                                        if (File.Exists(sTmp))
                                        {
                                            if (File.Exists(sDLCFile))
                                            {
                                                File.Delete(sDLCFile);
                                            }
                                        }
                                        WriteLog("Move dlc 4", 0);
                                        sDLCFile = sTmp;
                                        WriteLog("Move dlc 5", 0);
                                    }
                                }
                            }
                            catch (Exception ex)
                            {
                                WriteLog("Move dlc catch \r\n" + ex.Message, 0);
                            }
                        }
                    }
                    WriteLog("ENDE Move dlc", 0);
                    // From here on sWorkPath is the user path, so InfoOut is written there.
                    sWorkPath = sUserWorkPath;
                }

            }
            WriteLog("Ende sWorkPath != sUserWorkPath", 0);
            WriteLog("Wirte InfoOut.txt", 0);
            // An empty sParamFile falls back to InfoOut.txt, but the file is written only when
            // bHaveParam is set.
            if (sParamFile.Length <= 0)
            {
                sParamFile = "InfoOut.txt";
            }
            if ((bHaveParam) && (sParamFile.Length > 0))
            {
                string sPath = sWorkPath + "\\" + sParamFile;
                if (File.Exists(sPath) == true)
                {
                    File.Delete(sPath);
                }
                // Two lines are written, DDD: and DLC:, each followed by the file path or by
                // nothing when that file does not exist; an earlier file of the same name is
                // deleted first.
                string[] output = new string[2];
                output[0] = "";
                output[1] = "";
                // File.Exists is checked again here, so a path whose file is gone gives an entry
                // with nothing after the colon.
                if (File.Exists(sDDDFile))
                {
                    output[0] = "DDD:" + sDDDFile;
                }
                else
                {
                    output[0] = "DDD:";
                }
                if (File.Exists(sDLCFile))
                {
                    output[1] = "DLC:" + sDLCFile;
                }
                else
                {
                    output[1] = "DLC:";
                }
                // A write failure is shown in strListUser and does not stop the method; the two
                // lines are still listed.
                try
                {
                    File.WriteAllLines(sPath, output);
                }
                catch (Exception ex)
                {
                    sMeldung = ex.Message;
                    strListUser.Insert(0, sMeldung);
                }
                strListUser.Insert(0, output[0]);
                strListUser.Insert(0, output[1]);
            }
            WriteLog("Ende Wirte InfoOut.txt", 0);

            bStartRun = false;
            // In parameter mode with bFoundA, bFoundF or bParamHidden set, the process ends with
            // exit code 0 after one second, so this method does not return in that case.
            if ((bFoundA) || (bFoundF) || (bParamHidden))
            {
                if (bHaveParam)
                {
                    strListDebug.Insert(0, sParamOut);
                    WriteLog("Card Reader wird beendet.", 0);
                    strListDebug.Insert(0, "Card Reader wird beendet.");
                    strListUser.Insert(0, "Card Reader wird beendet.");
                    Thread.Sleep(1000);
                    WriteLog("Environment.Exit(0)", 0);
                    System.Environment.Exit(0);
                }
            }
            // Reached only when no exit happened; the user is asked to close the program.
            strListDebug.Insert(0, "Bitte Card Reader beenden.");
            strListUser.Insert(0, "Bitte Card Reader beenden.");
            WriteLog("Bitte Card Reader beenden.", 0);

            return Ret;
        }
        /// <summary>
        /// Reports an unrecognised card type and always returns -1.
        /// </summary>
        public int NOCard()
        {
            Int32 iRet = -1;
            strListUser.Insert(0, "Unkowen Cardtype");
            strListDebug.Insert(0, "Unkowen Cardtype");
            return iRet;

        }
        /// <summary>
        /// Sends one command of isend bytes and returns 1 only when the answer is exactly the two
        /// bytes 90 00; any other answer gives -1 with its first two bytes in sRetCodeHex, e.g.
        /// 0x6A and 0x82 become "6A 82". Bad arguments or a Transmit exception return -1 and leave
        /// sRetCodeHex and sMeldung unchanged.
        /// </summary>
        public int ExeCommand(byte[] byteSend, Int32 isend, ref string sRetCodeHex, ref string sMeldung)
        {
            if (isend <= 0)
            {
                return -1;
            }
            if (byteSend == null)
            {
                return -1;
            }

            if (byteSend.Length < isend)
            {
                return -1;
            }
            Int32 iRet = 0;
            Int32 iCode1 = 0;
            Int32 iCode2 = 0;
            byte[] bRead = new byte[100];
            MemSetBuffer(ref bRead, 0, 100);
            // RetLen1 passes the 100-byte capacity; the check below reads it as the answer length.
            Int32 RetLen1 = 100;
            try
            {
                PCSReader.SCard.Transmit(byteSend, isend, bRead, ref RetLen1);
            }
            catch (Exception ex)
            {
                iRet = -1;
                ex.Message.ToString();
                return iRet;
            }
            // The status must be the whole answer, so a longer answer ending in 90 00 still counts
            // as failure.
            if ((RetLen1 == 2) && (bRead[0] == 0x90) && (bRead[1] == 0))
            {
                sMeldung = "IO";
                iCode1 = bRead[0];
                iCode2 = bRead[1];
                sRetCodeHex = iCode1.ToString("X2") + " " + iCode2.ToString("X2");
                iRet = 1;
            }
            else
            {
                sMeldung = "NOT IO";
                iRet = -1;
                iCode1 = bRead[0];
                iCode2 = bRead[1];
                sRetCodeHex = iCode1.ToString("X2") + " " + iCode2.ToString("X2");
            }
            return iRet;

        }
        /// <summary>
        /// Two-step signing: a four-byte command is retried until accepted, then a second command
        /// fetches an answer whose data part goes into SigBuffer and into a new EFS_ record in
        /// CardDataList. iSigLen is the capacity on entry and the copied length on success. Returns
        /// 1 on success, 0 if the second step fails or the data does not fit, and -1 if the first
        /// step never succeeds.
        /// </summary>
        public Int32 MakeSignatur(string sEFName, string sAdr, ref byte[] SigBuffer, ref Int32 iSigLen, ref string sRetCodeHex)
        {
            Int32 iRet = -1;
            sRetCodeHex = "00 00";
            Int32 iCode1 = 0;
            Int32 iCode2 = 0;
            byte[] bSend = new byte[40];
            MemSetBuffer(ref bSend, 0, 40);
            Int32 Len1 = 0;
            // bRead is sized by iSigLen as passed in, and every try in both steps clears it to
            // that length.
            byte[] bRead = new byte[iSigLen];
            MemSetBuffer(ref bRead, 0, iSigLen);
            Int32 iRetLen = 0;
            bool bSigFirstHaken = false;

            // Up to 10 tries; Len1 is 4, so byte 4, set to 0, is not sent. An answer starting 90
            // 00 succeeds, one starting 00 00 is retried at once, any other answer of two or more
            // bytes stops with its last two bytes as the code, and an exception stops with code 00
            // 00.
            for (Int32 i = 0; i <= 9; i++)
            {
                bSend[0] = 0x80;
                bSend[1] = 0x2A;
                bSend[2] = 0x90;
                bSend[3] = 0x00;
                bSend[4] = 0;
                Len1 = 4;

                iRetLen = iSigLen;
                // For a workshop card the answer length passed to Transmit is 144 instead of
                // iSigLen.
                if (iCardType == (int)Equipment.WorkshopCard)
                {
                    Len1 = 4;
                    iRetLen = 144;
                }


                MemSetBuffer(ref bRead, 0, iSigLen);
                try
                {
                    PCSReader.SCard.Transmit(bSend, Len1, bRead, ref iRetLen);
                }
                catch (Exception ex)
                {
                    ex.Message.ToString();
                    iCode1 = 0;
                    iCode2 = 0;
                    sRetCodeHex = iCode1.ToString("X2") + " " + iCode2.ToString("X2");
                    break;
                }
                // Here the status is checked in the first two bytes, while the code stored on
                // success comes from the last two.
                if ((iRetLen >= 2) && (bRead[0] == 0x90) && (bRead[1] == 0))
                {
                    iCode1 = bRead[iRetLen - 2];
                    iCode2 = bRead[iRetLen - 1];
                    sRetCodeHex = iCode1.ToString("X2") + " " + iCode2.ToString("X2");
                    bSigFirstHaken = true;
                    break;
                }
                else if ((iRetLen >= 2) && (bRead[0] == 0x00) && (bRead[1] == 0))
                {
                }
                else
                {
                    if (iRetLen >= 2)
                    {
                        iCode1 = bRead[iRetLen - 2];
                        iCode2 = bRead[iRetLen - 1];
                        sRetCodeHex = iCode1.ToString("X2") + " " + iCode2.ToString("X2");
                        break;
                    }
                }
            }
            // The second step runs only after the first was accepted; its fifth byte is 0x40 for
            // iSigType 2 and 0x80 for 1 or any other value, and Len1 5 leaves byte 5 unsent.
            iRetLen = iSigLen;
            if (bSigFirstHaken)
            {
                MemSetBuffer(ref bSend, 0, 40);
                MemSetBuffer(ref bRead, 0, iSigLen);
                bSend[0] = 0x00;
                bSend[1] = 0x2A;
                bSend[2] = 0x9E;
                bSend[3] = 0x9A;
                if (iSigType == 2)
                {
                    bSend[4] = 0x40;
                }
                else if (iSigType == 1)
                {
                    bSend[4] = 0x80;
                }
                else
                {
                    bSend[4] = 0x80;
                }

                bSend[5] = 0x00;
                Len1 = 5;
                iRetLen = iSigLen;
                bool bSigCmd2Haken = false;
                stCardMemory sData = new stCardMemory();
                Int32 i;
                // Up to 10 tries again, but the status is read from the last two bytes and success
                // needs more than 2 bytes, so a bare 90 00 without data is not accepted. A
                // trailing 00 00 is retried; an answer shorter than 2 bytes is retried with code
                // 63 61; other answers stop the loop.
                for (i = 0; i <= 9; i++)
                {
                    iRetLen = iSigLen;
                    if (iCardType == (int)Equipment.WorkshopCard)
                    {
                        iRetLen = 144;
                    }
                    try
                    {
                        PCSReader.SCard.Transmit(bSend, Len1, bRead, ref iRetLen);
                    }
                    catch (Exception ex)
                    {
                        ex.Message.ToString();
                        iCode1 = 0;
                        iCode2 = 0;
                        sRetCodeHex = iCode1.ToString("X2") + " " + iCode2.ToString("X2");
                        break;
                    }
                    if ((iRetLen > 2) && (bRead[iRetLen - 2] == 0x90) && (bRead[iRetLen - 1] == 0))
                    {
                        iCode1 = bRead[iRetLen - 2];
                        iCode2 = bRead[iRetLen - 1];
                        sRetCodeHex = iCode1.ToString("X2") + " " + iCode2.ToString("X2");
                        bSigCmd2Haken = true;
                        break;
                    }
                    else if ((iRetLen >= 2) && (bRead[iRetLen - 2] == 0x00) && (bRead[iRetLen - 1] == 0))
                    {
                        iCode1 = bRead[iRetLen - 2];
                        iCode2 = bRead[iRetLen - 1];
                        sRetCodeHex = iCode1.ToString("X2") + " " + iCode2.ToString("X2");
                    }
                    else
                    {
                        if (iRetLen >= 2)
                        {
                            iCode1 = bRead[iRetLen - 2];
                            iCode2 = bRead[iRetLen - 1];
                            sRetCodeHex = iCode1.ToString("X2") + " " + iCode2.ToString("X2");
                            break;
                        }
                        else
                        {
                            iCode1 = 0x63;
                            iCode2 = 0x61;
                            sRetCodeHex = iCode1.ToString("X2") + " " + iCode2.ToString("X2");
                        }
                    }
                }
                if (bSigCmd2Haken)
                {
                    iRet = 0;
                    // Copies only when the data part, iRetLen - 2 bytes, fits: for a 130-byte
                    // answer iSigLen must be at least 128 and becomes 128. When it does not fit,
                    // the code is set to 63 62 and 0 is returned.
                    if ((iSigLen > 0) && (SigBuffer != null))
                    {
                        if (iSigLen >= iRetLen - 2)
                        {
                            bool bBufferCleared = false;
                            try
                            {
                                MemSetBuffer(ref SigBuffer, 0, iSigLen);
                                bBufferCleared = true;
                            }
                            catch (Exception ex)
                            {

                                // 99 and 99 print as 63 63 through X2 and stand for a failed clear
                                // of SigBuffer; iRet then stays 0.
                                iCode1 = 99;
                                iCode2 = 99;
                                sRetCodeHex = iCode1.ToString("X2") + " " + iCode2.ToString("X2");
                                ex.Message.ToString();

                            }
                            if (bBufferCleared)
                            {
                                // The data length is the answer minus its two status bytes;
                                // SigBuffer and the new record receive the same bytes.
                                iSigLen = iRetLen - 2;
                                for (i = 0; i <= (iSigLen - 1); i++)
                                {
                                    SigBuffer[i] = bRead[i];
                                }
                                iCode1 = bRead[iRetLen - 2];
                                iCode2 = bRead[iRetLen - 1];
                                sRetCodeHex = iCode1.ToString("X2") + " " + iCode2.ToString("X2");
                                sData = new stCardMemory();
                                sData.Clear();
                                sData.EFName = "EFS_" + sEFName;
                                // sAdr must be hex: Int32.Parse throws FormatException otherwise,
                                // and nothing in this method catches it.
                                sData.iDDDIndex = Int32.Parse(sAdr, System.Globalization.NumberStyles.HexNumber);
                                sData.uiSollSize = (uint)(iSigLen);
                                sData.uiByteSize = (uint)(iSigLen);
                                sData.pByteBuffer = new byte[iSigLen];
                                MemSetBuffer(ref sData.pByteBuffer, 0, iSigLen);
                                for (i = 0; i <= (iSigLen - 1); i++)
                                {
                                    sData.pByteBuffer[i] = bRead[i];

                                }
                                sData.uiByteSize = (uint)(iSigLen);
                                strListDebug.Insert(0, "Sigatur " + sEFName + " io :" + sData.uiByteSize.ToString() + " Code:" + sRetCodeHex);
                                // Within this file, nSig is set only here, to 1, on the records
                                // this method adds.
                                sData.nSig = 1;
                                
                                CardDataList.Add(sData);
                                iRet = 1;
                            }
                        }
                        else
                        {
                            iCode1 = 99;
                            iCode2 = 98;
                            sRetCodeHex = iCode1.ToString("X2") + " " + iCode2.ToString("X2");
                        }
                    }
                }
            }
            return iRet;
        }
        /// <summary>
        /// Selects sFileIDHex, sends the four-byte command held in bHash until accepted, then
        /// repeats select, that command and a five-byte command in a loop. A 67 00 answer lowers
        /// the fifth byte by one and starts a new round; the loop ends on success, when that byte
        /// reaches 0, or on any other answer. The answer data is not stored. Once the first step
        /// has passed, iRet ends as 1 on success and 0 otherwise.
        /// </summary>
        public Int32 MakeSigGNSSPlaces(string sFileIDHex)
        {
            Int32 ReturnCode = 0;
            Int32 iRet = 0;
            Int32 iSendLen = 0;
            string sMeldung = "";
            string sRetCodeHex = "";

            byte[] bSend = new byte[40];
            MemSetBuffer(ref bSend, 0, 40);
            byte[] bRead = new byte[2000];
            MemSetBuffer(ref bRead, 0, 2000);
            Int32 iRetLen = 0;
            ReturnCode = SetFile(sFileIDHex, ref iRet, ref sRetCodeHex, ref sMeldung);
            // SetFile returns only 1 or -1, so this condition is the success case.
            if (ReturnCode >= 0)
            {
                MemSetBuffer(ref bSend, 0, 40);
                bSend[0] = 0x80;
                bSend[1] = 0x2A;
                bSend[2] = 0x90;
                bSend[3] = 0x00;
                iSendLen = 4;
                bool bSigFirstHaken = false;
                Thread.Sleep(50);
                // Status comes from the last two bytes here; a trailing 00 00 waits 50 ms and
                // retries, up to 10 tries in all.
                for (Int32 i = 0; i <= 9; i++)
                {
                    MemSetBuffer(ref bRead, 0, 2000);
                    iRetLen = 2000;
                    try
                    {
                        PCSReader.SCard.Transmit(bSend, iSendLen, bRead, ref iRetLen);
                    }
                    catch (Exception ex)
                    {
                        ex.Message.ToString();
                        break;
                    }
                    if ((iRetLen >= 2) && (bRead[iRetLen - 2] == 0x90) && (bRead[iRetLen - 1] == 0))
                    {
                        sRetCodeHex = bRead[iRetLen - 2].ToString("X2") + " " + bRead[iRetLen - 1].ToString("X2");
                        bSigFirstHaken = true;
                        break;
                    }
                    else if ((iRetLen >= 2) && (bRead[iRetLen - 2] == 0x00) && (bRead[iRetLen - 1] == 0))
                    {
                        sRetCodeHex = bRead[iRetLen - 2].ToString("X2") + " " + bRead[iRetLen - 1].ToString("X2");
                        Thread.Sleep(50);
                    }
                    else
                    {

                        if (iRetLen >= 2)
                            sRetCodeHex = bRead[iRetLen - 2].ToString("X2") + " " + bRead[iRetLen - 1].ToString("X2");
                        break;
                    }
                }
                if (bSigFirstHaken)
                {

                    MemSetBuffer(ref bSend, 0, 40);
                    MemSetBuffer(ref bRead, 0, 200);
                    bSend[0] = 0x00;
                    bSend[1] = 0x2A;
                    bSend[2] = 0x9E;
                    bSend[3] = 0x9A;
                    // The fifth byte starts at 0x84 for iSigType 2 and at 0x80 otherwise, and is
                    // lowered below on each 67 00 answer.
                    if (iSigType == 2)
                    {
                        bSend[4] = 0x84;
                    }
                    else if (iSigType == 1)
                    {
                        bSend[4] = 0x80;
                    }
                    else
                    {
                        bSend[4] = 0x80;
                    }
                    bSend[5] = 0x00;
                    iSendLen = 5;
                    // bHash holds the same four bytes as the first step and is resent in every
                    // round.
                    byte[] bHash = { 0x80, 0x2A, 0x90, 0x00 };
                    bool bSigCmd2Haken = false;

                    // Each round re-selects the file and reruns the four-byte command first,
                    // without checking the select result. Starting from 0x80, a card that keeps
                    // answering 67 00 gives rounds with 0x80, 0x7F and so on down to 0x01, so the
                    // loop stops after 128 rounds.
                    while (true)
                    {
                        ReturnCode = SetFile(sFileIDHex, ref iRet, ref sRetCodeHex, ref sMeldung);
                        bSigFirstHaken = false;
                        for (Int32 i = 0; i <= 9; i++)
                        {
                            MemSetBuffer(ref bRead, 0, 2000);
                            iRetLen = 2000;
                            try
                            {
                                PCSReader.SCard.Transmit(bHash, 4, bRead, ref iRetLen);
                            }
                            catch (Exception ex)
                            {
                                ex.Message.ToString();
                                break;
                            }
                            if ((iRetLen >= 2) && (bRead[iRetLen - 2] == 0x90) && (bRead[iRetLen - 1] == 0))
                            {
                                sRetCodeHex = bRead[iRetLen - 2].ToString("X2") + " " + bRead[iRetLen - 1].ToString("X2");
                                bSigFirstHaken = true;
                                break;
                            }
                            else if ((iRetLen >= 2) && (bRead[iRetLen - 2] == 0x00) && (bRead[iRetLen - 1] == 0))
                            {
                                sRetCodeHex = bRead[iRetLen - 2].ToString("X2") + " " + bRead[iRetLen - 1].ToString("X2");
                                Thread.Sleep(50);
                            }
                            else
                            {
                                if (iRetLen >= 2)
                                    sRetCodeHex = bRead[iRetLen - 2].ToString("X2") + " " + bRead[iRetLen - 1].ToString("X2");
                                break;
                            }
                        }
                        // A round whose four-byte command is never accepted ends the whole loop as
                        // a failure.
                        if (!bSigFirstHaken)
                        {
                            break;
                        }
                        MemSetBuffer(ref bRead, 0, 2000);
                        iRetLen = 2000;
                        try
                        {
                            PCSReader.SCard.Transmit(bSend, iSendLen, bRead, ref iRetLen);
                        }
                        catch (Exception ex)
                        {
                            ex.Message.ToString();
                            break;
                        }
                        if ((iRetLen >= 2) && (bRead[iRetLen - 2] == 0x90) && (bRead[iRetLen - 1] == 0))
                        {
                            sRetCodeHex = bRead[iRetLen - 2].ToString("X2") + " " + bRead[iRetLen - 1].ToString("X2");
                            bSigCmd2Haken = true;
                            break;
                        }
                        else if ((iRetLen >= 2) && (bRead[iRetLen - 2] == 0x00) && (bRead[iRetLen - 1] == 0))
                        {
                            sRetCodeHex = bRead[iRetLen - 2].ToString("X2") + " " + bRead[iRetLen - 1].ToString("X2");
                            bSigCmd2Haken = true;
                            break;
                        }
                        else if ((iRetLen >= 2) && (bRead[iRetLen - 2] == 0x67) && (bRead[iRetLen - 1] == 0))
                        {
                            sRetCodeHex = bRead[iRetLen - 2].ToString("X2") + " " + bRead[iRetLen - 1].ToString("X2");
                            if (bSend[4] > 0)
                            {
                                bSend[4]--;
                            }
                            if (bSend[4] == 0)
                            {
                                break;
                            }
                        }
                        else
                        {
                            if (iRetLen >= 2)
                                sRetCodeHex = bRead[iRetLen - 2].ToString("X2") + " " + bRead[iRetLen - 1].ToString("X2");
                            break;
                        }
                    }

                    iRet = bSigCmd2Haken ? 1 : 0;
                }
            }
            MemSetBuffer(ref bSend, 0, 40);
            return iRet;
        }
        /// <summary>
        /// Builds a seven-byte command whose last two bytes are the file ID: 0501 parses to 1281
        /// and splits into 0x05 and 0x01. Spaces in sFileIDHex are removed first, and only IDs up
        /// to FFFF fit the two bytes. Returns 1 for an exact two-byte 90 00 answer and -1
        /// otherwise, with the answer length in iRet; a Transmit exception returns -1 with iRet 0
        /// and code 00 00.
        /// </summary>
        public Int32 SetFile(string sFileIDHex, ref Int32 iRet, ref string sRetCodeHex, ref string sMeldung)
        {
            Int32 ReturnCode = 0;
            iRet = 0;
            sRetCodeHex = "00 00";
            sMeldung = "";
            byte[] bSend = new byte[100];
            MemSetBuffer(ref bSend, 0, 100);
            byte[] bRead = new byte[100];
            MemSetBuffer(ref bRead, 0, 100);
            bSend[0] = 0x00;
            bSend[1] = 0xA4;
            bSend[2] = 0x02;
            bSend[3] = 0x0C;
            bSend[4] = 0x02;
            string sTmp = sFileIDHex.Replace(" ", "");
            // A non-hex ID makes Int32.Parse throw FormatException before anything is sent.
            Int32 iFileID = Int32.Parse(sTmp, System.Globalization.NumberStyles.HexNumber);
            bSend[5] = (byte)(iFileID / 256);
            bSend[6] = (byte)(iFileID % 256);
            Int32 Len1 = 100;
            try
            {
                PCSReader.SCard.Transmit(bSend, 7, bRead, ref Len1);
            }
            catch (Exception ex)
            {
                ReturnCode = -1;
                sTmp = ex.Message;
                return ReturnCode;
            }
            // Only an exact two-byte answer 90 00 counts; iRet gets the answer length in both
            // branches.
            if ((Len1 == 2) && (bRead[0] == 0x90) && (bRead[1] == 0))
            {
                sMeldung = "IO";
                sRetCodeHex = bRead[0].ToString("X2") + " " + bRead[1].ToString("X2");
                ReturnCode = 1;
                iRet = Len1;
            }
            else
            {
                sMeldung = "NOT IO";
                ReturnCode = -1;
                sRetCodeHex = bRead[0].ToString("X2") + " " + bRead[1].ToString("X2");
                iRet = Len1;
            }

            return ReturnCode;
        }
        /// <summary>
        /// Reads four bytes as a big-endian count of seconds since the Unix epoch in UTC: 00 00 00
        /// 3C gives 60 and RetDT one minute after the epoch. It returns 0 and leaves RetDT at the
        /// Dt2 default when the buffer is null or not 4 bytes long, or when the time lies after the
        /// current clock.
        /// </summary>
        public Int64 MakeDTByByte4(byte[] pByteBuffer, ref System.DateTime RetDT)
        {
            uint uiSeconds = 0;
            System.DateTime Dt = new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc);
            System.DateTime Dt2 = new DateTime(2000, 1, 1, 0, 0, 0, DateTimeKind.Utc);
            RetDT = Dt2;
            if ((pByteBuffer != null) && (pByteBuffer.Length == 4))
            {
                // ToHex gives eight hex digits; Convert.ToInt32 with base 16 reads values above
                // 7FFFFFFF as negative, and the uint cast restores the unsigned count.
                uiSeconds = (uint)Convert.ToInt32((ToHex(pByteBuffer)), 16);
                Dt2 = Dt.AddSeconds(uiSeconds);
                if (Dt2 > System.DateTime.Now)
                {
                    uiSeconds = 0;
                }
                else if (Dt2 < Dt)
                {
                    uiSeconds = 0;
                }
                else
                {
                    RetDT = Dt2;

                }


            }
            return uiSeconds;
        }
        /// <summary>
        /// Writes the seconds since the epoch for inDatetime into four bytes, high byte first, and
        /// checks them by decoding with MakeDTByByte4; a mismatch, such as a time after the current
        /// clock, returns 0. Example: 300 seconds gives 00 00 01 2C. A null buffer is replaced by a
        /// new 4-byte array; a buffer of another length or a time before the epoch returns 0
        /// without writing.
        /// </summary>
        public Int64 MakeByte4ByDateTime(DateTime inDatetime, ref byte[] pByteBuffer)
        {
            uint uiSeconds = 0;
            uint uiTmp = 0;
            System.DateTime Dt = new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc);
            System.DateTime Dt2 = new DateTime(2000, 1, 1, 0, 0, 0, DateTimeKind.Utc);
            if (pByteBuffer == null)
            {
                pByteBuffer = new byte[4];
            }
            if ((pByteBuffer != null) && (pByteBuffer.Length == 4))
            {
                if (inDatetime >= Dt)
                {
                    // The uint cast truncates TotalSeconds, so fractions of a second are dropped.
                    uiSeconds = (uint)(inDatetime - Dt).TotalSeconds;

                    uiTmp = uiSeconds;
                    pByteBuffer[0] = (byte)(uiTmp / 256 / 256 / 256);
                    uiTmp = uiTmp % (256 * 256 * 256);
                    pByteBuffer[1] = (byte)(uiTmp / 256 / 256);
                    uiTmp = uiTmp % (256 * 256);
                    pByteBuffer[2] = (byte)(uiTmp / 256);
                    uiTmp = uiTmp % (256);
                    pByteBuffer[3] = (byte)uiTmp;
                    // Dt2 serves here only as the target for the decoded date.
                    uiTmp = (uint)MakeDTByByte4(pByteBuffer, ref Dt2);
                    if (uiTmp != uiSeconds)
                    {
                        uiSeconds = 0;
                    }

                }

            }
            return uiSeconds;
        }
        /// <summary>
        /// Hex text of the whole buffer, two uppercase digits per byte and no separators: bytes
        /// 0x0A and 0xFF become 0AFF.
        /// </summary>
        public string ToHex(byte[] In_Buffer)
        {
            StringBuilder stb = new StringBuilder();
            foreach (byte b in In_Buffer)
                stb.Append(b.ToString("X2"));
            return stb.ToString();
        }
    }
}
