/*
 * Reads a first-generation driver card over PC/SC and stamps a new download date onto it.
 * Read_DriverCard walks a fixed list of card files, each read through SelReadDriver or
 * ReadDriverFile and then signed with MakeSignatur, and reports progress through iIstWork against
 * iSollWork. At the end it writes the current time into the file 050E through WriteDriverFile and
 * WriteFileSep, then sets sDDDFile so that Make_DDD can write the export. WriteFileSep sends its
 * APDUs through ExeCommand and reads the status word from the last two bytes of the reply;
 * ReadFileSep does the same for a plain read.
 */
using System;
using System.Windows.Forms;
using GS.PCSC;
using System.Management;
using System.IO;

namespace GARTENIA
{
    public partial class frmCardReader : Form
    {
        #region Signaturtest

        /// <summary>
        /// Converts DateTime.Now into four bytes, selects sAdr and writes those bytes at offset 0
        /// through WriteFileSep. Returns 0, or the first negative code from SetFile or
        /// WriteFileSep. sEFName and iSoll are not used by this code.
        /// </summary>
        public int WriteDriverFile(int iGeneration, string sEFName, string sAdr, int iSoll, ref string sMeldung)
        {
            int funcReturn = 0;
            int iReturnCode = 0;
            sMeldung = "";
            byte[] pByteBuffer = new byte[4];

            // WriteFileSep rejects any buffer that is not exactly 4 bytes long, so the date must
            // go in this four-byte form.
            MakeByte4ByDateTime(DateTime.Now, ref pByteBuffer);

            int iptrLen = 300;
            int iRealInt = iptrLen;
            string sRetCodeHex = "";

            // iRealInt starts at 300 and is passed by reference, so SetFile may change it. The
            // value it leaves is not used here.
            iReturnCode = SetFile(sAdr, ref iRealInt, ref sRetCodeHex, ref sMeldung);

            if (iReturnCode < 0)
            {
                return iReturnCode;
            }

            int iOffset = 0;
            int iReadLenTmp = 4;
            // The same variable iReadLenTmp is passed as both iReadLen and iBufferlen.
            // WriteFileSep overwrites both, so its value after the call means nothing here.
            iReturnCode = WriteFileSep(iGeneration, iOffset, ref iReadLenTmp, ref pByteBuffer, ref iReadLenTmp, ref sRetCodeHex, ref sMeldung);

            return iReturnCode < 0 ? iReturnCode : funcReturn;
        }

        //Aktuelle Operation: 
        //iGeneration : 1 Gen1, 2 Gen2
        //iOffset	 : gelesene Offset aus der Datenkarte
        //ByRef iReadLen	: neue Werte veranlasst werden soll
        //byteBuffer		:  gelesene Bytes
        //sRetCode 		: Returncode (4 Hexadezimalzeichen)
        //sMeldung		 : Meldung bei sonsten -1 als function return
        public int WriteFileSep(int iGeneration, int iOffset, ref int iReadLen, ref byte[] byteBuffer, ref int iBufferlen, ref string sRetCodeHex, ref string sMeldung)
        {

            // Selects the application for the given generation, selects EF 050E, writes the four
            // bytes of byteBuffer at iOffset with UPDATE BINARY, and reads them back with READ
            // BINARY. Returns -1 for a bad buffer, a failed select or a failed write. Returns -2
            // if the generation 2 application select fails. In every other case it returns 0.
            int funcReturn = 0;
            string sTmp = "";
            sRetCodeHex = "00 00";
            sMeldung = "";
            iBufferlen = 0;

            // Rejecting both null and any length other than 4 keeps byteBuffer[0..3] inside the
            // array when the write command is built below.
            if (byteBuffer == null)
            {
                sMeldung = "No Buffer";
                return -1;
            }

            if (byteBuffer.Length != 4)
            {
                sMeldung = "No Buffer";
                return -1;
            }

            byte[] byteData = new byte[100]; // 2 ByteCommand 2 Byte Pos 1 Len 1 Byte
            MemSetBuffer(ref byteData, 0, 100);

            byte[] byteBufferOut = new byte[500];
            MemSetBuffer(ref byteBufferOut, 0, 500);

            //Features
            iReadLen = 8;
            // 8 % 256 stays 8. iReadLen is set again before the read-back, so this value is not
            // used.
            iReadLen = iReadLen % 256;

            sTmp = "";

            int iResult = 0;

            DateTime dt = new DateTime(2000, 1, 1, 0, 0, 0, 0); ;
            DateTime dtDriver = new DateTime(2000, 1, 1, 0, 0, 0, 0); ;
            // dtDriver holds the date being written and is not used after this. dt keeps
            // 2000-01-01 unless the read-back succeeds.
            MakeDTByByte4(byteBuffer, ref dtDriver);

            int iReturn = 0;
            int iByteToSend = 11;
            int iaa = 0;
            int iSW = 0;

            // SELECT by name (INS A4, P1 04) with Lc 6 and the six name bytes that follow. Only
            // this generation's select result is checked; a failure stops the method with -2.
            if (iGeneration == 2)
            {
                MemSetBuffer(ref byteData, 0, 512);

                byteData[0] = 0x00;//CLA
                byteData[1] = 0xa4;//INS
                byteData[2] = 0x04;//P1
                byteData[3] = 0x0c;//P2
                byteData[4] = 0x06;//Lc
                byteData[5] = 0xff;
                byteData[6] = 0x53;
                byteData[7] = 0x4d;
                byteData[8] = 0x52;
                byteData[9] = 0x44;
                byteData[10] = 0x54;

                byteData[11] = 0x00;//Le

                iByteToSend = 11;
                sRetCodeHex = "";
                sMeldung = "";
                iReturn = ExeCommand(byteData, iByteToSend, ref sRetCodeHex, ref sMeldung);

                sMeldung = "";
                iIstWork = 1 * 11;

                if (iReturn >= 0)
                {
                    strListDebug.Insert(0, "Tacho Autetificierung IO");
                }
                else
                {
                    strListDebug.Insert(0, "Tacho Autetificierung Not IO");
                    return -2;
                }

            }


            // Generation 1 uses the same SELECT layout with a different six-byte name. Its result
            // is not checked, so the method carries on to the EF select either way. Any generation
            // other than 1 or 2 skips both selects.
            if (iGeneration == 1)
            {
                MemSetBuffer(ref byteData, 0, 512);

                byteData[0] = 0x00;//CLA
                byteData[1] = 0xa4;//INS
                byteData[2] = 0x04;//P1
                byteData[3] = 0x0c;//P2
                byteData[4] = 0x06;//Lc
                byteData[5] = 0xff;
                byteData[6] = 0x54;
                byteData[7] = 0x41;
                byteData[8] = 0x43;
                byteData[9] = 0x48;
                byteData[10] = 0x4F;

                byteData[11] = 0x00;//Le

                sRetCodeHex = "";
                sMeldung = "";
                iByteToSend = 11;
                iReturn = ExeCommand(byteData, iByteToSend, ref sRetCodeHex, ref sMeldung);
                sMeldung = "";

                iIstWork = 1 * 11;
            }

            sRetCodeHex = "00 00";
            sMeldung = "";
            string EFName = "050E";
            int iLen = 2;
            // EF 050E has to be selected before the UPDATE BINARY below, because that command does
            // not name a file.
            iReturn = SetFile(EFName, ref iLen, ref sRetCodeHex, ref sMeldung);
            if (iReturn < 0)
            {
                return -1;
            }

            iLen = 0;

            // UPDATE BINARY: CLA 00, INS D6, then the offset split into P1 (high byte) and P2 (low
            // byte), then Lc 4. For example, iOffset 300 gives P1 = 300/256 = 1 and P2 = 300%256 =
            // 44.
            byteData[0] = 0x00;
            byteData[1] = 0xd6;
            byteData[2] = (byte)(iOffset / 256);
            byteData[3] = (byte)(iOffset % 256);
            byteData[4] = 0x04;

            byteData[5] = byteBuffer[0];
            byteData[6] = byteBuffer[1];
            byteData[7] = byteBuffer[2];
            byteData[8] = byteBuffer[3];

            byteData[9] = 0x00;

            // Nine bytes are sent: the five-byte header plus the four data bytes. byteData[9] lies
            // outside that length and is not transmitted.
            iByteToSend = 9;
            //Update einer Bytesequenz
            iResult = ExeCommand(byteData, iByteToSend, ref sRetCodeHex, ref sMeldung);
            if (iResult < 0)
            {
                return -1;
            }

            //Geschriebenes Datum zuruecklesen
            iReadLen = 4;

            // READ BINARY (INS B0) at the same offset, with Le = 4 % 250 = 4. Bytes 5 to 8 are
            // cleared but lie outside the five bytes that are sent.
            byteData[0] = 0x00;
            byteData[1] = 0xb0;
            byteData[2] = (byte)(iOffset / 256);
            byteData[3] = (byte)(iOffset % 256);
            byteData[4] = (byte)(iReadLen % 250);
            byteData[5] = 0x00;
            byteData[6] = 0x00;
            byteData[7] = 0x00;
            byteData[8] = 0x00;
            // On input, iReadLen gives Transmit the capacity of the 500-byte reply buffer.
            // Transmit replaces it with the length actually received, status word included.
            iReadLen = 500; //Receive length

            try
            {
                PCSReader.SCard.Transmit(byteData, 5 /*SendPci.pcbLength*/, byteBufferOut, ref iReadLen);
            }
            catch (System.Exception ex)
            {
                sTmp = ex.Message;
                sMeldung = sTmp;
                return -1;
            }

            // The status word is the last two received bytes. It is formatted as two uppercase hex
            // pairs, for example "90 00".
            iaa = byteBufferOut[iReadLen - 2];
            iSW = byteBufferOut[iReadLen - 1];
            sRetCodeHex = iaa.ToString("X2") + " " + iSW.ToString("X2");

            // Only a success status decodes the first four reply bytes back into dt. Otherwise the
            // message below still shows the 2000-01-01 default and the method still returns 0.
            if (sRetCodeHex == "90 00")
            {
                byte[] byteDate = new byte[4];
                MemSetBuffer(ref byteDate, 0, 4);
                byteDate[0] = byteBufferOut[0];
                byteDate[1] = byteBufferOut[1];
                byteDate[2] = byteBufferOut[2];
                byteDate[3] = byteBufferOut[3];
                sTmp = "";
                MakeDTByByte4(byteDate, ref dt);
            }

            sMeldung = "New Dowload Datum: " + dt.ToString("yyyy.MM.dd HH:mm:ss");
            strListDebug.Insert(0, sMeldung);
            strListUser.Insert(0, sMeldung);

            sTmp = "";
            return funcReturn;
        }

        //iOffset		: Offset für read binary
        //ByRef iReadLen		: Länge des read buffer wird aktualisiert
        //byteBufferReturn		: Lesepuffer
        //ErrMsg		: Fehlerbeschreibung
        //sRetCode 		: Returncode (4 Hexadezimalzeichen)
        public int ReadFileSep(int iOffset, ref int iReadLen, ref byte[] byteBufferReturn, ref int iBufferlen, ref string sRetCodeHex, ref string sMeldung)
        {

            // Reads up to iReadLen bytes at iOffset with one READ BINARY and copies the data,
            // without its status word, into byteBufferReturn. On success it returns the number of
            // bytes copied and sets iBufferlen to that count and iReadLen to the data length. On
            // failure it returns -1 and sets iReadLen to 0; a buffer that is too small returns -2.
            int funcReturn = 0;
            string sTmp = "";
            sRetCodeHex = "00 00";
            sMeldung = "";
            iBufferlen = 0;

            // A length of zero or less is rejected before anything is sent to the card.
            if (iReadLen <= 0)
            {
                sMeldung = "No Leng for read";
                return -1;
            }

            if (byteBufferReturn == null)
            {
                sMeldung = "No Buffer";
                return -1;
            }

            // Clearing iReadLen bytes also tests the buffer size: if the buffer is shorter, the
            // exception is turned into -2 before any card traffic.
            try
            {
                MemSetBuffer(ref byteBufferReturn, 0, iReadLen);
            }
            catch
            {
                sMeldung = "Buffer to small";
                return -2;
            }

            byte[] byteData = new byte[100]; // 2 ByteCommand 2 Byte Pos 1 Len 1 Byte
            MemSetBuffer(ref byteData, 0, 100);

            byte[] byteBufferOut = new byte[500];
            MemSetBuffer(ref byteBufferOut, 0, 500);



            //Features
            iReadLen = iReadLen % 256;

            // Le is the requested length after % 256 and then % 250. For example, 300 becomes 44
            // and Le 44; 250 stays 250 and then gives Le 0.
            byteData[0] = 0x00;
            byteData[1] = 0xb0;
            byteData[2] = (byte)(iOffset / 256);
            byteData[3] = (byte)(iOffset % 256);
            byteData[4] = (byte)(iReadLen % 250);
            //Gelesene Bytes
            iReadLen = 500; //Receive length


            sTmp = "";

            try
            {
                // Only the five header bytes are sent. iReadLen, set to 500, is the receive
                // capacity and comes back as the received length.
                PCSReader.SCard.Transmit(byteData, 5 /*SendPci.pcbLength*/, byteBufferOut, ref iReadLen);
            }
            catch (System.Exception ex)
            {
                sTmp = ex.Message;
                sMeldung = sTmp;
                return -1;
            }

            int iResult = 0;
            int iStatus = 0;

            // The reply counts as a success only when at least two bytes arrived and they end in
            // 90 00. For example, 6 received bytes give 4 data bytes, a return of 4 and an
            // iReadLen of 4.
            if (iReadLen >= 2 && byteBufferOut[iReadLen - 2] == 0x90 && byteBufferOut[iReadLen - 1] == 0x00)
            {
                sMeldung = "IO";
                iResult = byteBufferOut[iReadLen - 2];
                iStatus = byteBufferOut[iReadLen - 1];
                sRetCodeHex = iResult.ToString("X2") + " " + iStatus.ToString("X2");
                funcReturn = 0;
                //Den status Code entfernen
                for (int j = 0; j < iReadLen - 2; j++)
                {
                    byteBufferReturn[j] = byteBufferOut[j];
                    funcReturn++;
                }
                iReadLen = iReadLen - 2;
                iBufferlen = funcReturn;
            }
            else
            {
                // On a failure status, sRetCodeHex still holds the card's two status bytes so the
                // caller can tell the cause.
                sMeldung = "NOT IO " + sMeldung;
                iResult = byteBufferOut[iReadLen - 2];
                iStatus = byteBufferOut[iReadLen - 1];
                sRetCodeHex = iResult.ToString("X2") + " " + iStatus.ToString("X2");
                funcReturn = -1;
                iReadLen = 0;
            }

            return funcReturn;
        }

        #endregion

        #region Drivercard

        public int Read_DriverCard()
        {
            // Reads the driver card files in a fixed order, signs each one that was read, takes
            // the holder's name from Identification and shows the last download date. It then
            // writes the new download date and builds sDDDFile. Steps go on after an earlier
            // failure, because iResultTacho is overwritten by each read.
            int funcReturn = 0;
            int iResultTacho = 0;
            string sMeldung = "";
            string sTmp = "";

            iIstWork = 0;
            // iIstWork is raised after each step against the fixed total iSollWork = 298; 149 * 2
            // near the end reaches that total.
            iSollWork = 298;

            sTmp = "";
            sTmp = sTmp + "Card 1G " + "\r\n";
            strListDebug.Insert(0, sTmp);
            strListUser.Insert(0, sTmp);

            strListUser.Insert(0, "Read Drivercard");
            strListDebug.Insert(0, "Read Drivercard");
            sHolderFirstName = "";
            sHolderSurName = "";

            byte[] byteBuffer = new byte[32768];
            MemSetBuffer(ref byteBuffer, 0, 32768);
            string sRetCodeHex = "";

            //Holen der Signatur
            byte[] pSigBuffer = new byte[300];
            MemSetBuffer(ref pSigBuffer, 0, 300);
            int iSigBufferLen = 300;


            //------------------Tacho

            string sFile = "";


            // Each file is read first; MakeSignatur is called only when the read returned 0 or
            // more. iSetMax is set before each signature, and timSigStep runs only for the
            // duration of that MakeSignatur call.
            sFile = "Application_Identification";
            iResultTacho = SelReadDriver(sFile, "0501", 10, ref sMeldung);
            iIstWork = 2 * 2;
            if (iResultTacho >= 0)
            {
                MemSetBuffer(ref pSigBuffer, 0, 300);
                iSigBufferLen = 300;
                iSetMax = 2;
                timSigStep.Enabled = true;
                iResultTacho = MakeSignatur(sFile, "0501", ref pSigBuffer, ref iSigBufferLen, ref sRetCodeHex);
                timSigStep.Enabled = false;
            }


            iIstWork = 3 * 2;
            sFile = "Card_Certificate";
            iResultTacho = SelReadDriver(sFile, "c100", 194, ref sMeldung);
            iIstWork = 5 * 2;
            if (iResultTacho >= 0)
            {
                MemSetBuffer(ref pSigBuffer, 0, 300);
                iSigBufferLen = 300;
                iSetMax = 4;
                timSigStep.Enabled = true;
                iResultTacho = MakeSignatur(sFile, "c100", ref pSigBuffer, ref iSigBufferLen, ref sRetCodeHex);
                timSigStep.Enabled = false;
            }

            iIstWork = 6 * 2;
            sFile = "CA_Certificate";
            iResultTacho = SelReadDriver(sFile, "c108", 194, ref sMeldung);
            iIstWork = 8 * 2;
            if (iResultTacho >= 0)
            {
                MemSetBuffer(ref pSigBuffer, 0, 300);
                iSigBufferLen = 300;
                iSetMax = 6;
                timSigStep.Enabled = true;
                iResultTacho = MakeSignatur(sFile, "c108", ref pSigBuffer, ref iSigBufferLen, ref sRetCodeHex);
                timSigStep.Enabled = false;
            }

            iIstWork = 9 * 2;
            sFile = "Identification";
            iResultTacho = SelReadDriver(sFile, "0520", 143, ref sMeldung);
            iIstWork = 11 * 2;

            if (iResultTacho >= 0)
            {
                // Relies on the successful SelReadDriver call having appended the Identification
                // data as the last entry of CardDataList.
                stCardMemory stIdentification = CardDataList[CardDataList.Count - 1];
                sTmp = "";
                // The surname is taken from the 35 bytes at offsets 66 to 100 and the first names
                // from offsets 102 to 136. Each byte becomes one char, and leading and trailing
                // whitespace is trimmed.
                for (int i = 66; i < (66 + 35); i++)
                {
                    try
                    {
                        sTmp = sTmp + (char)(stIdentification.pByteBuffer[i]);
                    }
                    catch { break; }
                }
                sHolderSurName = sTmp.TrimStart().TrimEnd();

                iIstWork = 25;

                sTmp = "";
                for (int i = 102; i < (102 + 35); i++)
                {
                    sTmp = sTmp + (char)(stIdentification.pByteBuffer[i]);
                }
                sHolderFirstName = sTmp.TrimStart().TrimEnd();

                strListUser.Insert(0, "Drivercard Nutzer:" + sHolderFirstName + " " + sHolderSurName);
                strListDebug.Insert(0, "Drivercard Nutzer:" + sHolderFirstName + " " + sHolderSurName);
                iIstWork = 4 * 2;
            }

            // iResultTacho still holds the result of the Identification read, so the signature is
            // made only if that read succeeded.
            if (iResultTacho >= 0)
            {
                MemSetBuffer(ref pSigBuffer, 0, 300);
                iSigBufferLen = 300;
                iSetMax = 9;
                timSigStep.Enabled = true;
                iResultTacho = MakeSignatur(sFile, "0520", ref pSigBuffer, ref iSigBufferLen, ref sRetCodeHex);
                timSigStep.Enabled = false;
            }

            //Download
            iIstWork = 12 * 2;
            sFile = "Card_Download";
            // Card_Download is read as 4 bytes, and the last list entry is decoded as the previous
            // download date. Unlike most steps, it and Places leave iSetMax and timSigStep as they
            // are while signing.
            iResultTacho = SelReadDriver(sFile, "050E", 4, ref sMeldung);
            iIstWork = 14 * 2;
            if (iResultTacho >= 0)
            {
                DateTime dt = new DateTime(2000, 1, 1, 0, 0, 0, 0);
                byte[] pByteBuffer = CardDataList[CardDataList.Count - 1].pByteBuffer;
                MakeDTByByte4(pByteBuffer, ref dt);

                sTmp = "Last Download: " + dt.ToString("yyyy.MM.dd HH:mm:ss");

                strListDebug.Insert(0, sTmp);
                strListUser.Insert(0, sTmp);


                MemSetBuffer(ref pSigBuffer, 0, 300);
                iSigBufferLen = 300;
                iResultTacho = MakeSignatur(sFile, "050E", ref pSigBuffer, ref iSigBufferLen, ref sRetCodeHex);
            }

            iIstWork = 15 * 2;
            sFile = "Driving_Licence_info";
            iResultTacho = SelReadDriver(sFile, "0521", 53, ref sMeldung);
            iIstWork = 17 * 2;
            if (iResultTacho >= 0)
            {
                MemSetBuffer(ref pSigBuffer, 0, 300);
                iSigBufferLen = 300;
                iSetMax = 12;
                timSigStep.Enabled = true;
                iResultTacho = MakeSignatur(sFile, "0521", ref pSigBuffer, ref iSigBufferLen, ref sRetCodeHex);
                timSigStep.Enabled = false;
            }

            iIstWork = 18 * 2;
            sFile = "Events_Data";
            // The larger files, Events_Data, Faults_Data, Driver_Activity_Data, Vehicle_Used,
            // Places and Spezial_Conditions, go through ReadDriverFile; the smaller ones go
            // through SelReadDriver.
            iResultTacho = ReadDriverFile(sFile, "0502", 1728, ref sMeldung);
            iIstWork = 23 * 2;
            if (iResultTacho >= 0)
            {
                MemSetBuffer(ref pSigBuffer, 0, 300);
                iSigBufferLen = 300;
                iSetMax = 32;
                timSigStep.Enabled = true;
                iResultTacho = MakeSignatur(sFile, "0502", ref pSigBuffer, ref iSigBufferLen, ref sRetCodeHex);
                timSigStep.Enabled = false;
            }

            iIstWork = 28 * 2;
            sFile = "Faults_Data";
            iResultTacho = ReadDriverFile(sFile, "0503", 1152, ref sMeldung);
            iIstWork = 32 * 2;
            if (iResultTacho >= 0)
            {
                MemSetBuffer(ref pSigBuffer, 0, 300);
                iSigBufferLen = 300;
                iSetMax = 48;
                timSigStep.Enabled = true;
                iResultTacho = MakeSignatur(sFile, "0503", ref pSigBuffer, ref iSigBufferLen, ref sRetCodeHex);
                timSigStep.Enabled = false;
            }

            iIstWork = 36 * 2;
            sFile = "Driver_Activity_Data";
            iResultTacho = ReadDriverFile(sFile, "0504", 13780, ref sMeldung);
            iIstWork = 133;
            if (iResultTacho >= 0)
            {
                MemSetBuffer(ref pSigBuffer, 0, 300);
                iSigBufferLen = 300;
                iSetMax = 188;
                timSigStep.Enabled = true;
                iResultTacho = MakeSignatur(sFile, "0504", ref pSigBuffer, ref iSigBufferLen, ref sRetCodeHex);
                timSigStep.Enabled = false;
            }

            iIstWork = 97 * 2;
            sFile = "Vehicle_Used";
            iResultTacho = ReadDriverFile(sFile, "0505", 6202, ref sMeldung);
            iIstWork = 113 * 2;
            if (iResultTacho >= 0)
            {
                MemSetBuffer(ref pSigBuffer, 0, 300);
                iSigBufferLen = 300;
                iSetMax = 248;
                timSigStep.Enabled = true;
                iResultTacho = MakeSignatur(sFile, "0505", ref pSigBuffer, ref iSigBufferLen, ref sRetCodeHex);
                timSigStep.Enabled = false;
            }

            iIstWork = 129 * 2;
            sFile = "Places";
            iResultTacho = ReadDriverFile(sFile, "0506", 1121, ref sMeldung);
            iIstWork = 134 * 2;
            if (iResultTacho >= 0)
            {
                MemSetBuffer(ref pSigBuffer, 0, 300);
                iSigBufferLen = 300;
                iResultTacho = MakeSignatur(sFile, "0506", ref pSigBuffer, ref iSigBufferLen, ref sRetCodeHex);
            }

            iIstWork = 139 * 2;
            sFile = "Current_Usage";
            iResultTacho = SelReadDriver(sFile, "0507", 19, ref sMeldung);
            iIstWork = 141 * 2;
            if (iResultTacho >= 0)
            {
                MemSetBuffer(ref pSigBuffer, 0, 300);
                iSigBufferLen = 300;
                iSetMax = 270;
                timSigStep.Enabled = true;
                iResultTacho = MakeSignatur(sFile, "0507", ref pSigBuffer, ref iSigBufferLen, ref sRetCodeHex);
                timSigStep.Enabled = false;
            }

            iIstWork = 142 * 2;
            sFile = "Control_Activity_Data";
            iResultTacho = SelReadDriver(sFile, "0508", 46, ref sMeldung);
            iIstWork = 144 * 2;
            if (iResultTacho >= 0)
            {
                MemSetBuffer(ref pSigBuffer, 0, 300);
                iSigBufferLen = 300;
                iSetMax = 272;
                timSigStep.Enabled = true;
                iResultTacho = MakeSignatur(sFile, "0508", ref pSigBuffer, ref iSigBufferLen, ref sRetCodeHex);
                timSigStep.Enabled = false;
            }

            iIstWork = 145 * 2;
            sFile = "Spezial_Conditions";
            iResultTacho = ReadDriverFile(sFile, "0522", 280, ref sMeldung);
            iIstWork = 148 * 2;
            if (iResultTacho >= 0)
            {
                MemSetBuffer(ref pSigBuffer, 0, 300);
                iSigBufferLen = 300;
                iSetMax = 282;
                timSigStep.Enabled = true;
                iResultTacho = MakeSignatur(sFile, "0522", ref pSigBuffer, ref iSigBufferLen, ref sRetCodeHex);
                timSigStep.Enabled = false;
            }
            iIstWork = 149 * 2;

            // funcReturn starts at 100 and is passed by reference to SetFile as the length.
            // Read_DriverCard returns whatever value SetFile leaves in it.
            funcReturn = 100;
            sRetCodeHex = "00 00";
            sMeldung = "";
            sFile = "2G_Card_Download";
            string sEF = "050E";
            iResultTacho = SetFile(sEF, ref funcReturn, ref sRetCodeHex, ref sMeldung);

            int iBuffeLen = 4;
            // Writes the current time as the new download date into 050E. It passes generation 1,
            // so only the generation 1 select is sent. The result of this write is not checked.
            iResultTacho = WriteDriverFile(1, sFile, sEF, iBuffeLen, ref sMeldung); // 'Last Download

            // The export name is sWorkPath\C_<surname>_<first names>_<DTStart>.ddd. Make_DDD
            // returns -1 without writing if sDDDFile is still empty.
            sDDDFile = sWorkPath + "\\C_" + ToFileNamePart(sHolderSurName) + "_" + ToFileNamePart(sHolderFirstName) + "_" + DTStart.ToString("yyyy-MM-dd_HH-mm-ss") + ".ddd";

            iIstWork = 145 * 2;

            return funcReturn;
        }

        private static string ToFileNamePart(string sPart)
        {
            // Null or empty parts are returned unchanged, so an unread name leaves an empty
            // segment such as "C__".
            if (string.IsNullOrEmpty(sPart))
                return sPart;
            // Each character that is not allowed in a file name becomes '_'. For example,
            // "O/Brien" becomes "O_Brien", and the length never changes.
            char[] invalid = Path.GetInvalidFileNameChars();
            char[] chars = sPart.ToCharArray();
            for (int i = 0; i < chars.Length; i++)
            {
                if (Array.IndexOf(invalid, chars[i]) >= 0)
                    chars[i] = '_';
            }
            return new string(chars);
        }
        #endregion
    }
}
