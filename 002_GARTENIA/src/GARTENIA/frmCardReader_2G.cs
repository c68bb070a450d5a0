/*
 * Reads the elementary files of a second-generation company card through the card reader, and
 * turns the collected card data into a .ddd file. Read_CompanyCard2G restarts the reader and
 * selects the card application by its AID. It then handles six elementary files in a fixed order:
 * each one is selected with SetFile, read with ReadDriverFile and, if the read succeeds, passed to
 * MakeSignatur. Progress counters, debug lists, CardDataList and sDDDFile are form state shared
 * with those helpers. MakeContainerBuffer packs the card data named in DDDExportList into one
 * buffer, and MakeContainer writes that buffer and its length to disk behind a two-byte prefix.
 */
using System;
using System.Windows.Forms;
using System.Management;

using System.IO;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;


using GARTENIA.Interop.Wrapper;

namespace GARTENIA
{
    public partial class frmCardReader : Form
    {

        //*************************************************************************
        //Company Card lesen
        //*************************************************************************
        public int Read_CompanyCard2G()
        {
        // Return value of Read_CompanyCard2G. It stays 0 on the early exits and is set to 1 only
        // after all six files have been handled; SetFile also gets it by reference, but that final
        // assignment overrides whatever SetFile leaves in it.
        int intRetC = 0;
        int iRet = 0;

        string sFilepath = "";      //Dateipfad
        string sErrMsg = "";        //Antwort vom Leser ( nur Fehler )
        string sData = "";          //Antwort vom Leser ( nur neue Daten )

        string sFile = "";
        string sEF = "0000";

        //Progress Bar auf Null
        iSollWork = 100;
        // Progress restarts at 0 of 100 and is raised as steps finish.
        iIstWork = 0;

        byte[] bySendData = new byte[512];                 //Befehlsmemory
        int iSendDatalen = 512;                            //Länge des gesendeten Befehls

        int iReadPos = 0;
        byte[] byData = new byte[300];
        // Scratch buffer whose size is handed to MakeSignatur as iDatalen; it is cleared and
        // iDatalen is reset to 300 before each signature call.
        MemSetBuffer(ref byData, 0, 300);
        int iDatalen = 300;

              //Reader freischalten
              if (bReaderActivateCard == true)
              {
                  // Stop the Reader
                  iRet = Stop_Reader();
              }
              // Start the Card Reader
              iRet = Start_Reader(false);

              // Card commands go out only if the start succeeded and the reader reports an
              // activated card; otherwise 0 is returned without touching the card.
              if (iRet >= 0 && bReaderActivateCard == true)
              {

//***********************************
                //Select 2G Company Application
                sData = "Card 2G \r\n";
                strListDebug.Insert(0, sData);
                strListUser.Insert(0, sData);
                iIstWork = 1;
                // Clearing all 512 bytes makes sure no bytes from an earlier command stay in the
                // buffer.
                MemSetBuffer(ref bySendData, 0, 512);
                bySendData[0] = 0x00;  // CLASS
                bySendData[1] = 0xA4;  // INS = SELECT
                bySendData[2] = 0x04;  // P1 = SELECT BY NAME
                bySendData[3] = 0x0C;  // P2 = 0x0C(DefaultFile),0x04(Name)
                bySendData[4] = 0x06;  // Länge !
                bySendData[5] = 0xFF;  // AID
                bySendData[6] = 0x53;  // AID
                bySendData[7] = 0x4D;  // AID
                bySendData[8] = 0x52;  // AID
                bySendData[9] = 0x44;  // AID
                bySendData[10] = 0x54;  // AID
                bySendData[11] = 0x00;  // End
                // Only the first 11 bytes are sent: 5 header bytes plus the 6-byte AID. The 0x00
                // at index 11 lies past this length and is not part of the command.
                iSendDatalen = 11;
                sData = "";
                sErrMsg = "";
                iRet = ExeCommand(bySendData, iSendDatalen, ref sData, ref sErrMsg);
                sErrMsg = "";
                iIstWork = 11;
                // The whole read depends on this select. If it fails, the method returns 0 at once
                // and no elementary file is tried.
                if (iRet >= 0)
                {                    
                    strListDebug.Insert(0, "Tacho Autetificierung IO");
                }
                else
                {                    
                    strListDebug.Insert(0, "Tacho Autetificierung Not IO");
                    strListUser.Insert(0, "Tacho Autetificierung Not IO");
                    return intRetC;
                }                             
//***********************************

//***********************************
//EF 2G_Application_Identification
//***********************************
            sFile = "2G_Application_Identification";
            sEF = "0501";

            // The same block follows for every file. A failed select is logged but does not stop
            // the run; the next file is still tried and intRetC still ends up as 1.
            iRet = SetFile(sEF, ref intRetC, ref sData, ref sErrMsg);
            if (iRet > 0)
            {
                strListDebug.Insert(0, "Sel IO " + sFile + " C:" + sEF + " H:" + sData);
            }
            else
            {
                strListDebug.Insert(0, "Sel NOT IO " + sFile + " C:" + sEF + " H:" + sData);
            }

            if (iRet > 0)
            {
                // Each elementary file gets its own fixed iReadPos for ReadDriverFile: 5 here, 341
                // for the three certificate files, 139 for identification and 23922 for the
                // activity data.
                iReadPos = 5;
                iRet = ReadDriverFile(sFile, sEF, iReadPos, ref sErrMsg);
                iIstWork = 7;

                // Cleared before each read result is used, so data from the previous file cannot
                // leak into this signature.
                MemSetBuffer(ref byData, 0, 300);
                iDatalen = 300;
                        
                if (iRet > 0)
                {
                    iSetMax = 12;
                    // The timer runs only while MakeSignatur runs, and iSetMax is set to 12 before
                    // it is enabled. It is switched off right after the call whatever MakeSignatur
                    // returns.
                    timSigStep.Enabled = true;

                    iRet = MakeSignatur(sFile, sEF, ref byData, ref iDatalen, ref sData);

                    timSigStep.Enabled = false;
                }
            }

//***********************************
//EF 2G_CardMA_Certificate
//***********************************
            sFile = "2G_CardMA_Certificate";
            sEF = "C100";

            iRet = SetFile(sEF, ref intRetC, ref sData, ref sErrMsg);
            if (iRet > 0)
            {
                strListDebug.Insert(0, "Sel IO " + sFile + " C:" + sEF + " H:" + sData);
            }
            else
            {
                strListDebug.Insert(0, "Sel NOT IO " + sFile + " C:" + sEF + " H:" + sData);
            }

            if (iRet > 0)
            {
                iReadPos = 341;
                iRet = ReadDriverFile(sFile, sEF, iReadPos, ref sErrMsg);
                iIstWork = 7;

                MemSetBuffer(ref byData, 0, 300);
                iDatalen = 300;

                if (iRet > 0)
                {
                    iSetMax = 12;
                    timSigStep.Enabled = true;

                    iRet = MakeSignatur(sFile, sEF, ref byData, ref iDatalen, ref sData);

                    timSigStep.Enabled = false;
                }
            }

//***********************************
//EF 2G_CA_Certificate
//***********************************
            sFile = "2G_CA_Certificate";
            sEF = "C108";

            iRet = SetFile(sEF, ref intRetC, ref sData, ref sErrMsg);
            if (iRet > 0)
            {
                strListDebug.Insert(0, "Sel IO " + sFile + " C:" + sEF + " H:" + sData);
            }
            else
            {
                strListDebug.Insert(0, "Sel NOT IO " + sFile + " C:" + sEF + " H:" + sData);
            }

            if (iRet > 0)
            {
                iReadPos = 341;
                iRet = ReadDriverFile(sFile, sEF, iReadPos, ref sErrMsg);
                iIstWork = 7;

                MemSetBuffer(ref byData, 0, 300);
                iDatalen = 300;

                if (iRet > 0)
                {
                    iSetMax = 12;
                    timSigStep.Enabled = true;

                    iRet = MakeSignatur(sFile, sEF, ref byData, ref iDatalen, ref sData);

                    timSigStep.Enabled = false;
                }
            }

//***********************************
//EF 2G_CA_Link_Certificate
//***********************************
            sFile = "2G_CA_Link_Certificate";
            sEF = "C109";

            iRet = SetFile(sEF, ref intRetC, ref sData, ref sErrMsg);
            if (iRet > 0)
            {
                strListDebug.Insert(0, "Sel IO " + sFile + " C:" + sEF + " H:" + sData);
            }
            else
            {
                strListDebug.Insert(0, "Sel NOT IO " + sFile + " C:" + sEF + " H:" + sData);
            }

            if (iRet > 0)
            {
                iReadPos = 341;
                iRet = ReadDriverFile(sFile, sEF, iReadPos, ref sErrMsg);
                iIstWork = 7;

                MemSetBuffer(ref byData, 0, 300);
                iDatalen = 300;

                if (iRet > 0)
                {
                    iSetMax = 12;
                    timSigStep.Enabled = true;

                    iRet = MakeSignatur(sFile, sEF, ref byData, ref iDatalen, ref sData);

                    timSigStep.Enabled = false;
                }
            }

//***********************************
//EF 2G_Identification
//***********************************
            sFile = "2G_Identification";
            sEF = "0520";

            iRet = SetFile(sEF, ref intRetC, ref sData, ref sErrMsg);
            if (iRet > 0)
            {
                strListDebug.Insert(0, "Sel IO " + sFile + " C:" + sEF + " H:" + sData);
            }
            else
            {
                strListDebug.Insert(0, "Sel NOT IO " + sFile + " C:" + sEF + " H:" + sData);
            }

            if (iRet > 0)
            {
                iReadPos = 139;
                iRet = ReadDriverFile(sFile, sEF, iReadPos, ref sErrMsg);
                iIstWork = 7;

                MemSetBuffer(ref byData, 0, 300);
                iDatalen = 300;

                if (iRet > 0)
                {
                    iSetMax = 12;
                    timSigStep.Enabled = true;

                    iRet = MakeSignatur(sFile, sEF, ref byData, ref iDatalen, ref sData);

                    timSigStep.Enabled = false;
                }
            }

//***********************************
//EF 2G_Compay_Activity_Data
//***********************************
            sFile = "2G_Compay_Activity_Data";
            sEF = "050D";

            iRet = SetFile(sEF, ref intRetC, ref sData, ref sErrMsg);
            if (iRet > 0)
            {
                strListDebug.Insert(0, "Sel IO " + sFile + " C:" + sEF + " H:" + sData);
            }
            else
            {
                strListDebug.Insert(0, "Sel NOT IO " + sFile + " C:" + sEF + " H:" + sData);
            }

            if (iRet > 0)
            {
                // This is by far the largest value passed, so the activity data is the longest
                // step of the run.
                iReadPos = 23922;
                iRet = ReadDriverFile(sFile, sEF, iReadPos, ref sErrMsg);
                iIstWork = 7;

                MemSetBuffer(ref byData, 0, 300);
                iDatalen = 300;

                if (iRet > 0)
                {
                    iSetMax = 12;
                    timSigStep.Enabled = true;

                    iRet = MakeSignatur(sFile, sEF, ref byData, ref iDatalen, ref sData);

                    timSigStep.Enabled = false;
                }
            }


                  // These values are only reached after the application select succeeded, even if
                  // single files failed.
                  sFirmName = "CompanyCard";
                  // Builds the file name as sWorkPath\C_CompanyCard_ plus DTStart in
                  // yyyy-MM-dd_HH-mm-ss form plus .ddd. Two reads with the same DTStart second
                  // produce the same name.
                  sDDDFile = sWorkPath + "\\C_" + sFirmName + "_" + DTStart.ToString("yyyy-MM-dd_HH-mm-ss") + ".ddd";
                  intRetC = 1;
              }
              return intRetC;
    }

        /// <summary>
        /// Returns 0 if at least one DDDExportList entry matched card data, otherwise -1. bufferLen
        /// receives the number of bytes actually written, which can be less than the allocated
        /// size.
        /// </summary>
        private int MakeContainerBuffer(ref byte[] buffer, ref ulong bufferLen)
        {
            int retc = -1;
            int x = 0, y = 0;
            
            // Allocation size: each CardDataList entry adds 5 bytes plus its uiSollSize. For
            // example, two entries of 100 and 200 give 5+100+5+200 = 310, so the buffer gets 311
            // bytes.
            m_GesamtBytes = 0;
            for (x = 0; x < CardDataList.Count; x++)
            {
                m_GesamtBytes = m_GesamtBytes + 5;
                m_GesamtBytes = (int)(m_GesamtBytes + CardDataList[x].uiSollSize);
            }
            buffer = new byte[m_GesamtBytes + 1];

            //Speicher löschen
            ZeroMemory(ref buffer, (m_GesamtBytes + 1));

            // copy data into buffer
            ulong writepos = 0;
            // Output order follows DDDExportList, not CardDataList. Entries with no matching card
            // data are skipped and take no space in the buffer.
            for (x = 0; x < DDDExportList.Count; x++)
            {
                int id = -1;
                // The search does not stop at the first hit, so if two card entries share an
                // EFName, the last one wins.
                for (y = 0; y < CardDataList.Count; y++)
                {
                    if (CardDataList[y].EFName == DDDExportList[x].EFName)
                    {
                        id = y;
                    }
                }
                if (id != -1)
                {
                    // writepos is passed by reference, and its value after Header is the offset
                    // where the card bytes are copied.
                    Header(ref buffer, ref writepos, CardDataList[id].iDDDIndex,
                           CardDataList[id].uiByteSize, DDDExportList[x].nSig);

                    memcpy(ref buffer, (int)writepos, CardDataList[id].pByteBuffer,
                           0, (int)CardDataList[id].uiByteSize);

                    // Advances by uiByteSize, the amount actually copied, not by the uiSollSize
                    // used for the allocation.
                    writepos = writepos + CardDataList[id].uiByteSize;
                    retc = 0;
                }
            }

            // Only the filled part of the buffer counts. With the 311-byte example and one
            // 100-byte entry copied, the length is the header end plus 100.
            bufferLen = writepos;

            return retc;
        }

        /// <summary>
        /// Returns -1 for a zero length, a null buffer, an empty name, or an old file that could
        /// not be removed. Returns 0 after writing.
        /// </summary>
        private int MakeContainer(string sFileNameDDD, ref byte[] trep6daten, ulong trep6byteanz)
        {
            int retc = -1;
            if (trep6byteanz == 0)
                return retc;
            if (trep6daten == null)
                return retc;
            if (sFileNameDDD == "")
                return retc;

            // Attributes are reset first so that a read-only file can still be deleted. The delete
            // matters because File.OpenWrite does not truncate an existing file, and a longer old
            // file would keep its trailing bytes.
            if (File.Exists(sFileNameDDD))
            {
                File.SetAttributes(sFileNameDDD, FileAttributes.Normal);
                File.Delete(sFileNameDDD);
                if (File.Exists(sFileNameDDD))
                    return retc;
            }
            FileStream fs = File.OpenWrite(sFileNameDDD);
            if (fs != null)
            {
                retc = -2;
                // The file starts with two marker bytes taken from the DigitalTREP enumeration,
                // followed by the buffer. A 310-byte buffer gives a 312-byte file.
                fs.WriteByte((byte)Tacho.Enumerations.DigitalTREP.ID);
                fs.WriteByte((byte)Tacho.Enumerations.DigitalTREP.Card);
                // Writes trep6byteanz bytes from offset 0, so the length must not exceed the array
                // size.
                fs.Write(trep6daten, 0, (int)trep6byteanz);
                fs.Close();
                retc = 0;
            }
            return retc;
        }
    }
}
