/*
 * Reads tachograph smart cards through a card reader, with one method per card kind. Each method
 * selects elementary files by identifier, reads each at a fixed expected length, and hands it to
 * MakeSignatur with a 300-byte hash buffer that is cleared before every call. The two 2G methods
 * first restart the reader and send an application select command. They then select, read and sign
 * each certificate and identification file, and read, select and sign the data files. The other
 * two methods read, select and sign their files directly. All four set the shared iSollWork and
 * iIstWork fields, log newest-first into strListDebug and strListUser, and compose the .ddd output
 * path in sDDDFile from sWorkPath, a name part and DTStart.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Windows.Forms;

namespace GARTENIA
{
    public partial class frmCardReader : Form
    {
        #region WorkshopCard
        /// <summary>
        /// Returns 1 once every file step has been attempted. Returns 0 when the reader does not
        /// come up or the application select command fails. The individual file steps never abort
        /// the method; each one just logs and moves on.
        /// </summary>
        public int Read_WorkshopCard2G()
        {
            // a is the return value and is also passed by reference into SetFile. d holds the
            // status of each call, and a negative value stops the method only at the start and
            // select-command stages.
            int a, d;
            string sTemp;
            string sFile, sPath;
            string ssFile, ssPath;
            d = 0;
            a = 0;
            sTemp = "";
            sPath = "";
            sFile = "";

            // iSollWork is set to 100 here. iIstWork is raised to 1, then 11, and finally to 9 *
            // 30 = 270 at the end of a full run.
            iSollWork = 100;
            iIstWork = 0;

            byte[] a_bCommand;
            int i_LenCommand;
            int i_LenAnswer;
            byte[] a_bHash;
            int i_LenHash;
            // The hash buffer and its length go by reference into MakeSignatur. Both are therefore
            // reset to a zeroed 300-byte buffer before every signature step, so nothing the
            // previous call left behind is reused.
            i_LenHash = 300;
            a_bHash = new byte[300];
            MemSetBuffer(ref a_bHash, 0, 300);


            a_bCommand = new byte[512];
            i_LenCommand = 512;
            i_LenAnswer = 512;
            // An active card session is stopped before Start_Reader, so each read begins from a
            // fresh start. bReaderActivateCard is tested again after the start, so the body runs
            // only when the flag reads true at that point.
            if (bReaderActivateCard)
                d = Stop_Reader();
            d = Start_Reader(false);
            if ((d >= 0) && (bReaderActivateCard == true))
            {
                sTemp = "";
                sTemp = sTemp + "Card 2G \r\n";
                // Inserting at index 0 keeps the newest message at the top of both lists.
                strListDebug.Insert(0, sTemp);
                strListUser.Insert(0, sTemp);
                iIstWork = 1;
                // The whole 512-byte command buffer is zeroed before the command bytes are
                // written. i_LenCommand then tells ExeCommand how many bytes of it to use.
                MemSetBuffer(ref a_bCommand, 0, 512);
                //select tachograph G2 application
                a_bCommand[0] = 0x00;
                a_bCommand[1] = 0xA4;
                a_bCommand[2] = 0x04;
                a_bCommand[3] = 0x0C;
                a_bCommand[4] = 0x06;
                a_bCommand[5] = 0xFF;
                a_bCommand[6] = 0x53;
                a_bCommand[7] = 0x4D;
                a_bCommand[8] = 0x52;
                a_bCommand[9] = 0x44;
                a_bCommand[10] = 0x54;
                a_bCommand[11] = 0x00;
                i_LenCommand = 11;
                sFile = "";
                sPath = "";
                d = ExeCommand(a_bCommand, i_LenCommand, ref sFile, ref sPath);
                // sPath goes by reference into ExeCommand and again into every SetFile and
                // ReadDriverFile call below. It is cleared here so that whatever the command wrote
                // into it does not reach those calls.
                sPath = "";
                iIstWork = 11;
                // A negative result here is the only early exit after the reader has started. It
                // returns a, which is still 0, and no file is touched.
                if (d >= 0)
                    strListDebug.Insert(0, "Tacho Autetificierung IO");
                else
                {
                    strListDebug.Insert(0, "Tacho Autetificierung Not IO");
                    strListUser.Insert(0, "Tacho Autetificierung Not IO");
                    return a;
                }
                // a goes into SetFile by reference and may come back changed, so it is set to 100
                // again before each select in this first group. sFile is preset to "00 00" and is
                // what the log line prints after H: once SetFile has run.
                a = 100;
                sFile = "00 00";
                sPath = "";
                ssFile = "2G_Application_Identification";
                ssPath = "0501";
                d = SetFile(ssPath, ref a, ref sFile, ref sPath);
                //Application Identification
                if (d > 0)
                    strListDebug.Insert(0, "Sel IO " + ssFile + " C:" + ssPath + " H:" + sFile);
                else
                    strListDebug.Insert(0, "Sel NOT IO " + ssFile + " C:" + ssPath + " H:" + sFile);
                // Each file in this group follows the same three stages: select with SetFile, read
                // with ReadDriverFile at a fixed length, then MakeSignatur. A stage runs only when
                // the previous one returned a positive value, so a missing file is logged as Sel
                // NOT IO and skipped without stopping the method.
                if (d > 0)
                {
                    // The expected read lengths in this group are 17 bytes here, 341 for each of
                    // the four certificates, 211 for identification and 4 for the download file.
                    i_LenAnswer = 17;
                    d = ReadDriverFile(ssFile, ssPath, i_LenAnswer, ref sPath);
                    MemSetBuffer(ref a_bHash, 0, 300);
                    i_LenHash = 300;
                    if (d > 0)
                    {
                        // iSetMax is assigned just before timSigStep is enabled, and the timer is
                        // on only for the duration of MakeSignatur. Across the blocks the value
                        // climbs 12, 22, 32, 42, 52, 67 and 69.
                        iSetMax = 12;
                        timSigStep.Enabled = true;
                        d = MakeSignatur(ssFile, ssPath, ref a_bHash, ref i_LenHash, ref sFile);
                        timSigStep.Enabled = false;
                    }
                }
                //card MA Certificate
                a = 100;
                sFile = "00 00";
                sPath = "";
                ssFile = "2G_CardMA_Certificate";
                ssPath = "C100";
                // SetFile's result decides both the log line and whether the read happens. A
                // select failure on one certificate therefore has no effect on the certificates
                // that follow.
                d = SetFile(ssPath, ref a, ref sFile, ref sPath);
                if (d > 0)
                    strListDebug.Insert(0, "Sel IO " + ssFile + " C:" + ssPath + " H:" + sFile);
                else
                    strListDebug.Insert(0, "Sel NOT IO " + ssFile + " C:" + ssPath + " H:" + sFile);
                if (d > 0)
                {
                    i_LenAnswer = 341;
                    d = ReadDriverFile(ssFile, ssPath, i_LenAnswer, ref sPath);
                    MemSetBuffer(ref a_bHash, 0, 300);
                    i_LenHash = 300;
                    if (d > 0)
                    {
                        iSetMax = 22;
                        timSigStep.Enabled = true;
                        d = MakeSignatur(ssFile, ssPath, ref a_bHash, ref i_LenHash, ref sFile);
                        timSigStep.Enabled = false;
                    }
                }
                //card sign certificate
                a = 100;
                sFile = "00 00";
                sPath = "";
                ssFile = "2G_CardSignCertificate";
                ssPath = "C101";
                d = SetFile(ssPath, ref a, ref sFile, ref sPath);
                if (d > 0)
                    strListDebug.Insert(0, "Sel IO " + ssFile + " C:" + ssPath + " H:" + sFile);
                else
                    strListDebug.Insert(0, "Sel NOT IO " + ssFile + " C:" + ssPath + " H:" + sFile);
                if (d > 0)
                {
                    i_LenAnswer = 341;
                    d = ReadDriverFile(ssFile, ssPath, i_LenAnswer, ref sPath);
                    MemSetBuffer(ref a_bHash, 0, 300);
                    i_LenHash = 300;
                    if (d > 0)
                    {
                        iSetMax = 32;
                        timSigStep.Enabled = true;
                        d = MakeSignatur(ssFile, ssPath, ref a_bHash, ref i_LenHash, ref sFile);
                        timSigStep.Enabled = false;
                    }
                }

                //CA_Certificate
                a = 100;
                sFile = "00 00";
                sPath = "";
                ssFile = "2G_CA_Certificate";
                ssPath = "C108";
                d = SetFile(ssPath, ref a, ref sFile, ref sPath);
                if (d > 0)
                    strListDebug.Insert(0, "Sel IO " + ssFile + " C:" + ssPath + " H:" + sFile);
                else
                    strListDebug.Insert(0, "Sel NOT IO " + ssFile + " C:" + ssPath + " H:" + sFile);
                if (d > 0)
                {
                    i_LenAnswer = 341;
                    d = ReadDriverFile(ssFile, ssPath, i_LenAnswer, ref sPath);
                    MemSetBuffer(ref a_bHash, 0, 300);
                    i_LenHash = 300;
                    if (d > 0)
                    {
                        iSetMax = 42;
                        timSigStep.Enabled = true;
                        d = MakeSignatur(ssFile, ssPath, ref a_bHash, ref i_LenHash, ref sFile);
                        timSigStep.Enabled = false;
                    }
                }

                //Link_Certificate
                a = 100;
                sFile = "00 00";
                sPath = "";
                ssFile = "2G_Link_Certificate";
                ssPath = "C109";
                d = SetFile(ssPath, ref a, ref sFile, ref sPath);
                if (d > 0)
                    strListDebug.Insert(0, "Sel IO " + ssFile + " C:" + ssPath + " H:" + sFile);
                else
                    strListDebug.Insert(0, "Sel NOT IO " + ssFile + " C:" + ssPath + " H:" + sFile);
                if (d > 0)
                {
                    i_LenAnswer = 341;
                    d = ReadDriverFile(ssFile, ssPath, i_LenAnswer, ref sPath);
                    MemSetBuffer(ref a_bHash, 0, 300);
                    i_LenHash = 300;
                    if (d > 0)
                    {
                        iSetMax = 52;
                        timSigStep.Enabled = true;
                        d = MakeSignatur(ssFile, ssPath, ref a_bHash, ref i_LenHash, ref sFile);
                        timSigStep.Enabled = false;
                    }
                }
                //Worksop IDENTIFICATION
                a = 100;
                sFile = "00 00";
                sPath = "";
                ssFile = "2G_Identification";
                ssPath = "0520";
                d = SetFile(ssPath, ref a, ref sFile, ref sPath);
                if (d > 0)
                    strListDebug.Insert(0, "Sel IO " + ssFile + " C:" + ssPath + " H:" + sFile);
                else
                    strListDebug.Insert(0, "Sel NOT IO " + ssFile + " C:" + ssPath + " H:" + sFile);
                // The identification file is parsed in place before it is signed, because the firm
                // and holder names taken from it form the output file name at the end of the
                // method.
                if (d > 0)
                {
                    i_LenAnswer = 211;
                    d = ReadDriverFile(ssFile, ssPath, i_LenAnswer, ref sPath);
                    MemSetBuffer(ref a_bHash, 0, 300);
                    i_LenHash = 300;
                    if (d > 0)
                    {
                        int i1, i2;
                        // The bytes come from the last entry of CardDataList. This code depends on
                        // the list being non-empty and on that final entry holding the file just
                        // read; indexing at Count - 1 fails on an empty list.
                        stCardMemory stLastCard = CardDataList[CardDataList.Count - 1];
                        sTemp = "";
                        // The name fields are class fields, not locals. If this block is skipped,
                        // they keep whatever an earlier read left in them, and that value ends up
                        // in sDDDFile.
                        sHolderFirstName = "";
                        sHolderFirstName = "";
                        // Bytes 66 to 100 inclusive, 35 in all, become the firm name. Each byte is
                        // cast straight to a char, so byte values map one-to-one onto the first
                        // 256 Unicode code points with no code-page decoding. The result is
                        // trimmed at both ends.
                        for (i1 = 66; i1 < (0 + 101); i1++)
                            sTemp = sTemp + (char)(stLastCard.pByteBuffer[i1]);
                        sFirmName = sTemp.TrimStart().TrimEnd();
                        sTemp = "";
                        // The surname comes from bytes 138 to 172 and the first name from bytes
                        // 174 to 208, 35 bytes each. Byte 173, which lies between them, is not
                        // read.
                        for (i1 = 138; i1 < (0 + 173); i1++)
                            sTemp = sTemp + (char)(stLastCard.pByteBuffer[i1]);
                        sHolderSurName = sTemp.TrimStart().TrimEnd();
                        sTemp = "";
                        for (i2 = 174; i2 < (0 + 209); i2++)
                            sTemp = sTemp + (char)(stLastCard.pByteBuffer[i2]);
                        sHolderFirstName = sTemp.TrimStart().TrimEnd();
                        strListUser.Insert(0, "Drivercard Nutzer:" + sHolderFirstName + " " + sHolderSurName);
                        strListDebug.Insert(0, "Drivercard Nutzer:" + sHolderFirstName + " " + sHolderSurName);
                        iSetMax = 67;
                        timSigStep.Enabled = true;
                        d = MakeSignatur(ssFile, ssPath, ref a_bHash, ref i_LenHash, ref sFile);
                        timSigStep.Enabled = false;
                    }
                }
                //Card Dowload

                a = 100;
                sFile = "00 00";
                sPath = "";
                ssFile = "2G_Card_Download";
                ssPath = "0509";
                d = SetFile(ssPath, ref a, ref sFile, ref sPath);
                if (d > 0)
                    strListDebug.Insert(0, "Sel IO " + ssFile + " C:" + ssPath + " H:" + sFile);
                else
                    strListDebug.Insert(0, "Sel NOT IO " + ssFile + " C:" + ssPath + " H:" + sFile);

                if (d > 0)
                {
                    // The download file is read at only 4 bytes before it is signed with iSetMax
                    // 69.
                    i_LenAnswer = 4;
                    d = ReadDriverFile(ssFile, ssPath, i_LenAnswer, ref sPath);
                    MemSetBuffer(ref a_bHash, 0, 300);
                    i_LenHash = 300;
                    if (d > 0)
                    {
                        iSetMax = 69;
                        timSigStep.Enabled = true;
                        d = MakeSignatur(ssFile, ssPath, ref a_bHash, ref i_LenHash, ref sFile);
                        timSigStep.Enabled = false;
                    }
                }

                //Calibration
                ssFile = "2G_Calibration";
                // From here on the order changes. Each file is read first with ReadDriverFile or
                // SelReadDriver, and only when that returns zero or more is it selected with
                // SetFile (with a set to 128) and signed. No timer runs and no select result is
                // logged.
                ssPath = "050A";
                // Calibration is read at 26778 bytes, the largest length in this method. The
                // select that follows reuses sFile from the previous block, since sFile is not
                // reset to "00 00" in this group.
                d = ReadDriverFile(ssFile, ssPath, 26778, ref sPath);
                if (d >= 0)
                {
                    a = 128;
                    d = SetFile(ssPath, ref a, ref sFile, ref sPath);
                        MemSetBuffer(ref a_bHash, 0, 300);
                     d = MakeSignatur(ssFile, ssPath, ref a_bHash, ref i_LenHash, ref sFile);
                }


                //Sensor Installation Data
                ssFile = "2G_Sensor_Installation_Data";
                ssPath = "050B";
                // Some files in this group use SelReadDriver and others use ReadDriverFile. Both
                // take the same name, identifier, length and sPath arguments, and the steps after
                // them treat the two results alike.
                d = SelReadDriver(ssFile, ssPath, 102, ref sPath);
                if (d >= 0)
                {
                    a = 128;
                    d = SetFile(ssPath, ref a, ref sFile, ref sPath);
                        MemSetBuffer(ref a_bHash, 0, 300);
                     i_LenHash = 300;
                    d = MakeSignatur(ssFile, ssPath, ref a_bHash, ref i_LenHash, ref sFile);
                }

                //Events Data
                ssFile = "2G_Events_Data";
                ssPath = "0502";
                d = ReadDriverFile(ssFile, ssPath, 792, ref sPath);
                if (d >= 0)
                {
                    a = 128;
                    d = SetFile(ssPath, ref a, ref sFile, ref sPath);
                        MemSetBuffer(ref a_bHash, 0, 300);
                     i_LenHash = 300;
                    d = MakeSignatur(ssFile, ssPath, ref a_bHash, ref i_LenHash, ref sFile);
                }
                //Faults Data
                ssFile = "2G_Faults_Data";
                ssPath = "0503";
                d = ReadDriverFile(ssFile, ssPath, 288, ref sPath);
                if (d >= 0)
                {
                    a = 128;
                    d = SetFile(ssPath, ref a, ref sFile, ref sPath);
                        MemSetBuffer(ref a_bHash, 0, 300);
                     i_LenHash = 300;
                    d = MakeSignatur(ssFile, ssPath, ref a_bHash, ref i_LenHash, ref sFile);
                }
                //Driver Activity Data
                ssFile = "2G_Driver_Activity_Data";
                ssPath = "0504";
                d = ReadDriverFile(ssFile, ssPath, 496, ref sPath);
                if (d >= 0)
                {
                    a = 128;
                    d = SetFile(ssPath, ref a, ref sFile, ref sPath);
                        MemSetBuffer(ref a_bHash, 0, 300);
                     i_LenHash = 300;
                    d = MakeSignatur(ssFile, ssPath, ref a_bHash, ref i_LenHash, ref sFile);
                }
                //Vehicle Used
                ssFile = "2G_Vehicle_Used";
                ssPath = "0505";
                d = ReadDriverFile(ssFile, ssPath, 386, ref sPath);
                if (d >= 0)
                {
                    a = 128;
                    d = SetFile(ssPath, ref a, ref sFile, ref sPath);
                        MemSetBuffer(ref a_bHash, 0, 300);
                     i_LenHash = 300;
                    d = MakeSignatur(ssFile, ssPath, ref a_bHash, ref i_LenHash, ref sFile);
                }
                //Places
                ssFile = "2G_Places";
                ssPath = "0506";
                d = SelReadDriver(ssFile, ssPath, 170, ref sPath);
                if (d >= 0)
                {
                    a = 128;
                    d = SetFile(ssPath, ref a, ref sFile, ref sPath);
                        MemSetBuffer(ref a_bHash, 0, 300);
                     i_LenHash = 300;
                    d = MakeSignatur(ssFile, ssPath, ref a_bHash, ref i_LenHash, ref sFile);
                }
                //CurentUsage
                ssFile = "2G_Current_Usage";
                ssPath = "0507";
                d = SelReadDriver(ssFile, ssPath, 19, ref sPath);
                if (d >= 0)
                {
                    a = 128;
                    d = SetFile(ssPath, ref a, ref sFile, ref sPath);
                        MemSetBuffer(ref a_bHash, 0, 300);
                     i_LenHash = 300;
                    d = MakeSignatur(ssFile, ssPath, ref a_bHash, ref i_LenHash, ref sFile);
                }
                //Controll Activity
                ssFile = "2G_Control_Activity_Data";
                ssPath = "0508";
                d = SelReadDriver(ssFile, ssPath, 46, ref sPath);
                if (d >= 0)
                {
                    a = 128;
                    d = SetFile(ssPath, ref a, ref sFile, ref sPath);
                        MemSetBuffer(ref a_bHash, 0, 300);
                     i_LenHash = 300;
                    d = MakeSignatur(ssFile, ssPath, ref a_bHash, ref i_LenHash, ref sFile);
                }
                //spezial conditions
                ssFile = "2G_Spezial_Conditions";
                ssPath = "0522";
                d = SelReadDriver(ssFile, ssPath, 22, ref sPath);
                if (d >= 0)
                {
                    a = 128;
                    d = SetFile(ssPath, ref a, ref sFile, ref sPath);
                        MemSetBuffer(ref a_bHash, 0, 300);
                     i_LenHash = 300;
                    d = MakeSignatur(ssFile, ssPath, ref a_bHash, ref i_LenHash, ref sFile);
                }
                //spezial vehicle units used
                ssFile = "2G_VehicleUnits_Used";
                ssPath = "0523";
                d = SelReadDriver(ssFile, ssPath, 42, ref sPath);
                if (d >= 0)
                {
                    a = 128;
                    d = SetFile(ssPath, ref a, ref sFile, ref sPath);
                        MemSetBuffer(ref a_bHash, 0, 300);
                     i_LenHash = 300;
                    d = MakeSignatur(ssFile, ssPath, ref a_bHash, ref i_LenHash, ref sFile);
                }
                //spezial positionData
                ssFile = "2G_GNSS_Places";
                ssPath = "0524";
                d = ReadDriverFile(ssFile, ssPath, 362, ref sPath);
                // Unlike the rest of this group, the GNSS places file needs a strictly positive
                // read result. A zero return skips both its select and its signature.
                if (d > 0)
                {
                    a = 128;
                    d = SetFile(ssPath, ref a, ref sFile, ref sPath);
                        MemSetBuffer(ref a_bHash, 0, 300);
                     i_LenHash = 300;
                    d = MakeSignatur(ssFile, ssPath, ref a_bHash, ref i_LenHash, ref sFile);
                }

                // The firm, surname and first name pass through ToFileNamePart before being joined
                // with underscores after the WC_ prefix, followed by DTStart in
                // yyyy-MM-dd_HH-mm-ss form. The result has the shape
                // sWorkPath\WC_<firm>_<surname>_<first>_<timestamp>.ddd.
                sDDDFile = sWorkPath + "\\WC_" + ToFileNamePart(sFirmName) + "_" + ToFileNamePart(sHolderSurName) + "_" + ToFileNamePart(sHolderFirstName) + "_" + DTStart.ToString("yyyy-MM-dd_HH-mm-ss") + ".ddd";


                // a is set to 1 only here, after every file step has been attempted, whatever
                // their individual results were.
                iIstWork = 9 * 30;
                a = 1;
            }

            return a;
        }

        #endregion
        #region ControlCard
        /// <summary>
        /// Reads four files without restarting the reader or sending a select command. Each file is
        /// read first, then selected and signed. Returns 0 if no read succeeded; otherwise it
        /// returns whatever the last executed SetFile left in a, which goes in as 128.
        /// </summary>
        public int Read_ControlCard()
        {
            int a, d;
            string sTemp;
            string sFile, sPath;
            a = 0;
            d = 0;
            sTemp = "";
            sPath = "";
            sFile = "";


            // iSollWork here is 9 * 30 = 270. iIstWork steps through 16, 19, 22 and 270 as the
            // files are handled.
            iSollWork = 9 * 30;

            byte[] a_bHash;
            int i_LenHash;
            i_LenHash = 300;
            a_bHash = new byte[300];
            MemSetBuffer(ref a_bHash, 0, 300);

            strListUser.Insert(0, "Companycard");
            strListDebug.Insert(0, "Companycard");
            strListUser.Insert(0, "Companycard is in Work");
            strListDebug.Insert(0, "Companycard is in Work");

            // CA Certificate
            sTemp = "CA_Certificate";
            // The certificate is read at 194 bytes with SelReadDriver. On a result of zero or
            // more, it is selected by the same lowercase identifier with a set to 128, and then
            // signed.
            d = SelReadDriver(sTemp, "c108", 194, ref sPath);
            if (d >= 0)
            {
                a = 128;
                d = SetFile("c108", ref a, ref sFile, ref sPath);
                MemSetBuffer(ref a_bHash, 0, 300);
                i_LenHash = 300;
                d = MakeSignatur(sTemp, "c108", ref a_bHash, ref i_LenHash, ref sFile);
                // d is forced back to 0 after each signature, so the signature result never
                // reaches the next step. Only each file's own read result decides whether that
                // file is processed.
                d = 0;
            }
            // Card Certificate
            iIstWork = 16;
            sTemp = "Card_Certificate";
            d = SelReadDriver(sTemp, "c100", 194, ref sPath);
            if (d >= 0)
            {
                a = 128;
                d = SetFile("c100", ref a, ref sFile, ref sPath);
                MemSetBuffer(ref a_bHash, 0, 300);
                i_LenHash = 300;
                d = MakeSignatur(sTemp, "c100", ref a_bHash, ref i_LenHash, ref sFile);
                d = 0;
            }

            // Application_Identification
            iIstWork = 19;
            sTemp = "Application_Identification";
            // Application identification is read at 5 bytes in this method.
            d = SelReadDriver(sTemp, "0501", 5, ref sPath);
            if (d >= 0)
            {
                a = 128;
                d = SetFile("0501", ref a, ref sFile, ref sPath);
                MemSetBuffer(ref a_bHash, 0, 300);
                i_LenHash = 300;
                d = MakeSignatur(sTemp, "0501", ref a_bHash, ref i_LenHash, ref sFile);
                d = 0;

            }
            iIstWork = 22;
            // The firm name is fixed text rather than data read from the card. Every file produced
            // by this method therefore differs only in its DTStart timestamp.
            sFirmName = "UnkownControlCard";

            //Company_Activity_Data
            sTemp = "Company_Activity_Data";
            // Activity data at 050C is read at 23922 bytes with ReadDriverFile rather than
            // SelReadDriver.
            d = ReadDriverFile(sTemp, "050C", 23922, ref sPath);
            if (d >= 0)
            {
                a = 128;
                d = SetFile("050C", ref a, ref sFile, ref sPath);
                MemSetBuffer(ref a_bHash, 0, 300);
                i_LenHash = 300;
                d = MakeSignatur(sTemp, "050C", ref a_bHash, ref i_LenHash, ref sFile);
                d = 0;
            }

            iIstWork = 9 * 30;
            // sFirmName is inserted without ToFileNamePart here, giving
            // sWorkPath\C_UnkownControlCard_<timestamp>.ddd.
            sDDDFile = sWorkPath + "\\C_" + sFirmName + "_" + DTStart.ToString("yyyy-MM-dd_HH-mm-ss") + ".ddd";
            // iIstWork is written as 9 * 30 and then as the literal 270; both are the same value.
            iIstWork = 270;
            return a;
        }

        /// <summary>
        /// Uses the same reader restart and select command as the workshop method, then selects,
        /// reads and signs the 2G application identification, certificates, identification and
        /// activity files. Returns 1 after all file steps, or 0 if the reader does not start or the
        /// select command fails.
        /// </summary>
        public int Read_ControlCard2G()
        {
            int a, d;
            string sTemp;
            string sFile, sPath;
            string ssFile, ssPath;
            d = 0;
            a = 0;
            sTemp = "";
            sPath = "";
            sFile = "";

            iSollWork = 100;
            iIstWork = 0;

            byte[] a_bCommand;
            int i_LenCommand;
            int i_LenAnswer;

            byte[] a_bHash;
            int i_LenHash;
            i_LenHash = 300;
            a_bHash = new byte[300];
            MemSetBuffer(ref a_bHash, 0, 300);


            a_bCommand = new byte[512];
            i_LenCommand = 512;
            i_LenAnswer = 512;
            if (bReaderActivateCard)
                d = Stop_Reader();
            d = Start_Reader(false);
            // As in the workshop method, the flag is checked after Start_Reader, so a reader that
            // starts without setting it leaves a at 0.
            if ((d >= 0) && (bReaderActivateCard == true))
            {
                sTemp = "";
                sTemp = sTemp + "Card 2G \r\n";
                strListDebug.Insert(0, sTemp);
                strListUser.Insert(0, sTemp);
                iIstWork = 1;
                MemSetBuffer(ref a_bCommand, 0, 512);
                //select tachograph G2 application
                a_bCommand[0] = 0x00;
                a_bCommand[1] = 0xA4;
                a_bCommand[2] = 0x04;
                a_bCommand[3] = 0x0C;
                a_bCommand[4] = 0x06;
                a_bCommand[5] = 0xFF;
                a_bCommand[6] = 0x53;
                a_bCommand[7] = 0x4D;
                a_bCommand[8] = 0x52;
                a_bCommand[9] = 0x44;
                a_bCommand[10] = 0x54;
                a_bCommand[11] = 0x00;
                i_LenCommand = 11;
                sFile = "";
                sPath = "";
                d = ExeCommand(a_bCommand, i_LenCommand, ref sFile, ref sPath);
                sPath = "";
                iIstWork = 11;
                if (d >= 0)
                    strListDebug.Insert(0, "Tacho Autetificierung IO");
                else
                {
                    strListDebug.Insert(0, "Tacho Autetificierung Not IO");
                    strListUser.Insert(0, "Tacho Autetificierung Not IO");
                    // a is still 0 here, so this exit returns 0.
                    return a;
                }

                // a is not reset before the selects in this method. The first SetFile receives 0,
                // and each later one receives whatever the previous SetFile left in a. sFile is
                // set to "00 00" only for this first select; the later selects reuse whatever
                // earlier calls wrote into it.
                sFile = "00 00";
                sPath = "";
                ssFile = "2G_Application_Identification";
                ssPath = "0501";
                d = SetFile(ssPath, ref  a, ref sFile, ref sPath);
                //Application Identification
                if (d > 0)
                    strListDebug.Insert(0, "Sel IO " + ssFile + " C:" + ssPath + " H:" + sFile);
                else
                    strListDebug.Insert(0, "Sel NOT IO " + ssFile + " C:" + ssPath + " H:" + sFile);
                if (d > 0)
                {
                    // The expected lengths in this method are 5 bytes for application
                    // identification, 341 for each certificate, 211 for identification and 23922
                    // for the activity file.
                    i_LenAnswer = 5;
                    d = ReadDriverFile(ssFile, ssPath, i_LenAnswer, ref sPath);
                    MemSetBuffer(ref a_bHash, 0, 300);
                    i_LenHash = 300;
                    if (d > 0)
                    {
                        iSetMax = 12;
                        timSigStep.Enabled = true;
                        d = MakeSignatur(ssFile, ssPath, ref a_bHash, ref i_LenHash, ref sFile);
                        timSigStep.Enabled = false;
                    }
                }
                //card MA Certificate

                ssFile = "2G_CardMA_Certificate";
                ssPath = "C100";
                d = SetFile(ssPath, ref a, ref sFile, ref sPath);
                if (d > 0)
                    strListDebug.Insert(0, "Sel IO " + ssFile + " C:" + ssPath + " H:" + sFile);
                else
                    strListDebug.Insert(0, "Sel NOT IO " + ssFile + " C:" + ssPath + " H:" + sFile);
                if (d > 0)
                {
                    i_LenAnswer = 341;
                    d = ReadDriverFile(ssFile, ssPath, i_LenAnswer, ref sPath);
                    // From this file onward, iIstWork is set to 7 after each read, and iSetMax
                    // stays at 12 for every signature in the method.
                    iIstWork = 7;
                    MemSetBuffer(ref a_bHash, 0, 300);
                    i_LenHash = 300;
                    if (d > 0)
                    {
                        iSetMax = 12;
                        timSigStep.Enabled = true;
                        d = MakeSignatur(ssFile, ssPath, ref a_bHash, ref i_LenHash, ref sFile);
                        timSigStep.Enabled = false;
                    }
                }

                //CA_Certificate

                ssFile = "2G_CA_Certificate";
                ssPath = "C108";
                d = SetFile(ssPath, ref a, ref sFile, ref sPath);
                if (d > 0)
                    strListDebug.Insert(0, "Sel IO " + ssFile + " C:" + ssPath + " H:" + sFile);
                else
                    strListDebug.Insert(0, "Sel NOT IO " + ssFile + " C:" + ssPath + " H:" + sFile);
                if (d > 0)
                {
                    i_LenAnswer = 341;
                    d = ReadDriverFile(ssFile, ssPath, i_LenAnswer, ref sPath);
                    iIstWork = 7;
                    MemSetBuffer(ref a_bHash, 0, 300);
                    i_LenHash = 300;
                    if (d > 0)
                    {
                        iSetMax = 12;
                        timSigStep.Enabled = true;
                        d = MakeSignatur(ssFile, ssPath, ref a_bHash, ref i_LenHash, ref sFile);
                        timSigStep.Enabled = false;
                    }
                }

                //Link_Certificate

                ssFile = "2G_CA_Link_Certificate";
                ssPath = "C109";
                d = SetFile(ssPath, ref a, ref sFile, ref sPath);
                if (d > 0)
                    strListDebug.Insert(0, "Sel IO " + ssFile + " C:" + ssPath + " H:" + sFile);
                else
                    strListDebug.Insert(0, "Sel NOT IO " + ssFile + " C:" + ssPath + " H:" + sFile);
                if (d > 0)
                {
                    i_LenAnswer = 341;
                    d = ReadDriverFile(ssFile, ssPath, i_LenAnswer, ref sPath);
                    iIstWork = 7;
                    MemSetBuffer(ref a_bHash, 0, 300);
                    i_LenHash = 300;
                    if (d > 0)
                    {
                        iSetMax = 12;
                        timSigStep.Enabled = true;
                        d = MakeSignatur(ssFile, ssPath, ref a_bHash, ref i_LenHash, ref sFile);
                        timSigStep.Enabled = false;
                    }
                }
                //Control IDENTIFICATION

                ssFile = "2G_Identification";
                ssPath = "0520";
                d = SetFile(ssPath, ref a, ref sFile, ref sPath);
                if (d > 0)
                    strListDebug.Insert(0, "Sel IO " + ssFile + " C:" + ssPath + " H:" + sFile);
                else
                    strListDebug.Insert(0, "Sel NOT IO " + ssFile + " C:" + ssPath + " H:" + sFile);
                if (d > 0)
                {
                    // The identification file is read and signed here but not parsed, so no holder
                    // or firm names are taken from it.
                    i_LenAnswer = 211;
                    d = ReadDriverFile(ssFile, ssPath, i_LenAnswer, ref sPath);
                    iIstWork = 7;
                    MemSetBuffer(ref a_bHash, 0, 300);
                    i_LenHash = 300;
                    if (d > 0)
                    {
                        iSetMax = 12;
                        timSigStep.Enabled = true;
                        d = MakeSignatur(ssFile, ssPath, ref a_bHash, ref i_LenHash, ref sFile);
                        timSigStep.Enabled = false;
                    }
                }
                //Controller Activity Dowload

                ssFile = "2G_Controller_Activity_Data";
                ssPath = "050C";
                d = SetFile(ssPath, ref a, ref sFile, ref sPath);
                if (d > 0)
                    strListDebug.Insert(0, "Sel IO " + ssFile + " C:" + ssPath + " H:" + sFile);
                else
                    strListDebug.Insert(0, "Sel NOT IO " + ssFile + " C:" + ssPath + " H:" + sFile);

                if (d > 0)
                {
                    i_LenAnswer = 23922;
                    d = ReadDriverFile(ssFile, ssPath, i_LenAnswer, ref sPath);
                    iIstWork = 7;
                    MemSetBuffer(ref a_bHash, 0, 300);
                    i_LenHash = 300;
                    if (d > 0)
                    {
                        iSetMax = 12;
                        timSigStep.Enabled = true;
                        d = MakeSignatur(ssFile, ssPath, ref a_bHash, ref i_LenHash, ref sFile);
                        timSigStep.Enabled = false;
                    }
                }

                // The firm name is fixed text, so the output has the shape
                // sWorkPath\C_UnkownControlCard_<timestamp>.ddd. a becomes 1 only after this
                // point.
                sFirmName = "UnkownControlCard";
                sDDDFile = sWorkPath + "\\C_" + sFirmName + "_" + DTStart.ToString("yyyy-MM-dd_HH-mm-ss") + ".ddd";
                a = 1;
            }

            return a;
        }


        /// <summary>
        /// Follows the read, select and sign pattern of Read_ControlCard over five files. It adds
        /// identification at 0520 and reads activity data from 050D. The return value follows the
        /// same rule: 0 if no read succeeded, otherwise what the last SetFile left in a.
        /// </summary>
        public int Read_CompanyCard()
        {
            int a, d;
            string sTemp;
            string sFile, sPath;
            a = 0;
            d = 0;
            sTemp = "";
            sPath = "";
            sFile = "";

            byte[] a_bHash;
            int i_LenHash;
            i_LenHash = 300;
            a_bHash = new byte[300];
            MemSetBuffer(ref a_bHash, 0, 300);



            // iSollWork is 270 here. iIstWork moves through 16, 19, 22, 24 and 270.
            iSollWork = 9 * 30;

            strListUser.Insert(0, "Companycard");
            strListDebug.Insert(0, "Companycard");
            strListUser.Insert(0, "Companycard is in Work");
            strListDebug.Insert(0, "Companycard is in Work");

            // CA Certificate
            sTemp = "CA_Certificate";
            d = SelReadDriver(sTemp, "c108", 194, ref sPath);
            if (d >= 0)
            {
                a = 128;
                d = SetFile("c108", ref a, ref sFile, ref sPath);
                MemSetBuffer(ref a_bHash, 0, 300);
                i_LenHash = 300;
                d = MakeSignatur(sTemp, "c108", ref a_bHash, ref i_LenHash, ref sFile);
                d = 0;
            }
            // Card Certificate
            iIstWork = 16;
            sTemp = "Card_Certificate";
            d = SelReadDriver(sTemp, "c100", 194, ref sPath);
            if (d >= 0)
            {
                a = 128;
                d = SetFile("c100", ref a, ref sFile, ref sPath);
                MemSetBuffer(ref a_bHash, 0, 300);
                i_LenHash = 300;
                d = MakeSignatur(sTemp, "c100", ref a_bHash, ref i_LenHash, ref sFile);
                d = 0;
            }

            iIstWork = 19;
            sTemp = "Application_Identification";
            d = SelReadDriver(sTemp, "0501", 5, ref sPath);
            if (d >= 0)
            {
                a = 128;
                d = SetFile("0501", ref a, ref sFile, ref sPath);
                MemSetBuffer(ref a_bHash, 0, 300);
                i_LenHash = 300;
                d = MakeSignatur(sTemp, "0501", ref a_bHash, ref i_LenHash, ref sFile);
                d = 0;

            }
            //Indentifikation
            iIstWork = 22;
            sTemp = "Identification";
            // Identification is read at 139 bytes with ReadDriverFile and then signed, but it is
            // not parsed. The name part of the output file comes from the fixed text set just
            // below.
            d = ReadDriverFile(sTemp, "0520", 139, ref sPath);
            if (d >= 0)
            {
                a = 128;
                d = SetFile("0520", ref a, ref sFile, ref sPath);
                MemSetBuffer(ref a_bHash, 0, 300);
                i_LenHash = 300;
                d = MakeSignatur(sTemp, "0520", ref a_bHash, ref i_LenHash, ref sFile);
                d = 0;
            }
            iIstWork = 24;

            //Company_Call

            sFirmName = "CompanyCard";
            sTemp = "Company_Activity_Data";
            // Activity data is read at 23922 bytes from 050D. As in the other blocks, d is reset
            // to 0 afterwards, so the result does not affect anything after it.
            d = ReadDriverFile(sTemp, "050D", 23922, ref sPath);
            if (d >= 0)
            {
                a = 128;
                d = SetFile("050D", ref a, ref sFile, ref sPath);
                MemSetBuffer(ref a_bHash, 0, 300);
                i_LenHash = 300;
                d = MakeSignatur(sTemp, "050D", ref a_bHash, ref i_LenHash, ref sFile);
                d = 0;
            }

            iIstWork = 9 * 30;
            // sDDDFile is composed after all reads, whichever of them succeeded, giving
            // sWorkPath\C_CompanyCard_<timestamp>.ddd.
            sDDDFile = sWorkPath + "\\C_" + sFirmName + "_" + DTStart.ToString("yyyy-MM-dd_HH-mm-ss") + ".ddd";
            iIstWork = 9 * 30;
            return a;
        }
        #endregion
    }
}
