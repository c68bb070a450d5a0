/*
 * Reads a series of elementary files from a chip card through SetFile and ReadFileSep, copies each
 * file's bytes into an stCardMemory record and appends that record to CardDataList.
 * Read_WorkshopCard sets the order: for each file it calls SelReadDriver for a single read or
 * ReadDriverFile for a chunked read. After a successful read it selects the file again and calls
 * MakeSignatur. ReadDriverActivity and SelReadDriverBig are further chunked readers that follow
 * the same select, read and store steps. All methods share strListDebug as a log with the newest
 * line inserted at index 0, iIstWork as a progress counter, and CardDataList, whose order matters
 * because Read_WorkshopCard reads the Identification record back as the last entry; status words
 * come back as strings such as "90 00" and steer the read loops.
 */
using System;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using System.Timers;
namespace GARTENIA
{
    public partial class frmCardReader : Form
    {
        /// <summary>
        /// Reads an elementary file of expected size iSoll in chunks, starting at 240 bytes per
        /// read and shrinking the chunk whenever the card rejects the length. Returns 1 only when
        /// the loop ends on status "6B 00", which the code treats as the end of the file. Every
        /// other exit returns 0, including a failed select, so the result is never negative.
        /// sMeldung is cleared on entry and ends as "File Ende", a read summary, or whatever the
        /// last call left in it.
        /// </summary>
        public int ReadDriverFile(string sEFName, string sAdr, int iSoll, ref string sMeldung)
        {
            int iRekReturn = 0; // 1 ready, 0 Clear
            int iRet = 0;
            string sCode = "";
            string sSW1 = "";
            sMeldung = "";
            // bInfo is the 300-byte receive buffer for one chunk; each chunk is copied out into
            // bTemp before the next read overwrites it.
            int iSizeInfo = 300;
            byte[] bInfo = new byte[iSizeInfo];
            MemSetBuffer(ref bInfo, 0, iSizeInfo);
            

            int iTemp = 2;

            int iSizeTemp = 2;
            // bTemp assembles the whole file and is exactly iSoll bytes long; a chunk byte that
            // would land past its end raises an exception inside the copy loop, which is
            // swallowed, so that byte is dropped and not counted.
            byte[] bTemp = new byte[iSoll];
            MemSetBuffer(ref bTemp, 0, iSoll);

            int iByteCount = 0;


            int iSizeFile = iSizeInfo;
            strListDebug.Insert(0, "Sel EF" + sEFName);
            // SetFile selects the file at the hex address sAdr; a negative result returns 0 at
            // once, and no record is added to CardDataList.
            iRet = SetFile(sAdr, ref iSizeFile, ref sSW1, ref sMeldung);
            strListDebug.Insert(0, "Sel EF" + sEFName + " Code:" + sSW1);
            if (iRet < 0) return iRekReturn;
            iIstWork++;


            // iTmpOffset is both the file offset of the next read and the write position in bTemp;
            // iStep is the requested chunk length.
            int iTmpOffset = 0;
            int iStep = 240;
            int cntStep = 0;
            int iDebugStep = 0;
            // The loop has no count limit; it ends only on "6B 00", when the step ladder runs out
            // (1 -> 0), or on a status word it does not recognise.
            while (true)
            {
                MemSetBuffer(ref bInfo, 0, iSizeFile);
                iSizeTemp = iSizeFile;
                sSW1 = "";
                sMeldung = "";
                // iSizeTemp is reset to the 300-byte capacity before each call, and the value that
                // comes back is used as the number of bytes received; iTemp carries the requested
                // length.
                iSizeTemp = iSizeInfo;
                iTemp = iStep;
                iRet = ReadFileSep(iTmpOffset, ref iTemp, ref bInfo, ref iSizeTemp, ref sSW1, ref sMeldung);
                // A chunk counts as successful only when the result is non-negative and the status
                // is "90 00".
                if (iRet >= 0 && sSW1 == "90 00")
                {
                    iIstWork++;
                    strListDebug.Insert(0, "Have Temp Read Activity TempSize:" + iSizeTemp.ToString());
                    sCode = "";
                    cntStep++;
                    // For example, with iTmpOffset 240 and 192 bytes received, the bytes go to
                    // bTemp[240..431] and the next read starts at offset 432.
                    for (int iTmpInfo = 0; iTmpInfo < iSizeTemp; iTmpInfo++)
                    {
                        try
                        {
                            bTemp[iTmpInfo + iTmpOffset] = bInfo[iTmpInfo];
                            iByteCount++;
                        }
                        catch (Exception exSet) { sCode = exSet.Message; if (sCode.Length > 0) sCode = ""; }
                    }
                    strListDebug.Insert(0, "Have Read Activity " + cntStep + " StepSize:" + iStep + " Size:" + iByteCount +" Ges:"+iSoll);

                    if (iSizeTemp == 0) sCode = "";
                    // The offset advances by the bytes actually received, not by iStep, so a short
                    // chunk leaves no gap.
                    iTmpOffset += iSizeTemp;
                    if (iSizeTemp != iStep) sCode = "";
                }
                else
                {
                    // On "67 00" the step drops one rung on a fixed ladder (240, 144, 120, 96, 48,
                    // 24, 12, 4, 2, 1) and the same offset is read again. From 1 the loop stops. A
                    // step that is not on the ladder is kept and retried unchanged.
                    if (sSW1 == "67 00")
                    {

                        if (iStep == 240)
                        {
                            iStep = 144; strListDebug.Insert(0, "SetStep 240 -> 144 " + cntStep);
                        }
                        else if (iStep == 144)
                        {
                            iStep = 120; strListDebug.Insert(0, "SetStep 144 -> 120 " + cntStep);
                        }
                        else if (iStep == 120)
                        {
                            iStep = 96; strListDebug.Insert(0, "SetStep 120 -> 96 " + cntStep);
                        }
                        else if (iStep == 96)
                        {
                            iStep = 48; strListDebug.Insert(0, "SetStep 96 -> 48 " + cntStep);
                        }
                        else if (iStep == 48)
                        {
                            iStep = 24; strListDebug.Insert(0, "SetStep 48 -> 24 " + cntStep);
                        }
                        else if (iStep == 24)
                        {
                            iStep = 12; strListDebug.Insert(0, "SetStep 24 -> 12 " + cntStep);
                        }
                        else if (iStep == 12)
                        {
                            iStep = 4; strListDebug.Insert(0, "SetStep 12 -> 4 " + cntStep);
                        }
                        else if (iStep == 4)
                        {
                            iStep = 2; strListDebug.Insert(0, "SetStep 4 -> 2 " + cntStep);
                        }
                        else if (iStep == 2)
                        {
                            iStep = 1; strListDebug.Insert(0, "SetStep 2 -> 1 " + cntStep);
                        }
                        else if (iStep == 1) { iStep = 0; strListDebug.Insert(0, "SetStep 1 -> 0 Break " + cntStep); break; }
                        continue;
                    }
                    else if (sSW1 == "6B 00") { strListDebug.Insert(0, "End File Break " + cntStep); iRekReturn = 1; sMeldung = "File Ende";  break; }
                    // For a status containing "6C", the second byte is parsed as hex and the step
                    // is rounded down to the nearest rung; for example "6C 60" gives 96, which
                    // falls in [96, 120) and sets the step to 96. Substring(3, 2) relies on the
                    // "XX YY" layout with a space at index 2. A parsed value of 0, or of 240 and
                    // above, leaves the step unchanged.
                    if (sSW1.IndexOf("6C") >= 0)
                    {
                        sCode = "";
                        sCode = sSW1.Substring(3, 2);
                        iDebugStep = int.Parse(sCode, System.Globalization.NumberStyles.HexNumber);
                        if (iDebugStep >= 144 && iDebugStep < 240) iStep = 144;
                        else if (iDebugStep >= 120 && iDebugStep < 144) iStep = 120;
                        else if (iDebugStep >= 96 && iDebugStep < 120) iStep = 96;
                        else if (iDebugStep >= 48 && iDebugStep < 96) iStep = 48;
                        else if (iDebugStep >= 24 && iDebugStep < 48) iStep = 24;
                        else if (iDebugStep >= 12 && iDebugStep < 24) iStep = 12;
                        else if (iDebugStep >= 4 && iDebugStep < 12) iStep = 4;
                        else if (iDebugStep >= 2 && iDebugStep < 4) iStep = 2;
                        else if (iDebugStep >= 1 && iDebugStep < 2) iStep = 1;
                        continue;
                    }


                    // Any other status ends the loop, but the bytes gathered so far are still
                    // stored below.
                    strListDebug.Insert(0, "Break Unkown Code:"+ sSW1+" Last Read:"+ iSizeTemp .ToString()+" "+ cntStep);
                    break;
                }
            }
           

            // The record is built and appended on every path that got past the select, even when
            // nothing was read; its buffer is iSoll bytes long and stays zero past the copied
            // data.
            stCardMemory lMem = new stCardMemory();
            lMem.Clear();
            lMem.EFName = "EF_" + sEFName;
            // iDDDIndex is the numeric value of the hex address; for example "050A" gives 1290.
            lMem.iDDDIndex = int.Parse(sAdr, System.Globalization.NumberStyles.HexNumber);
            lMem.uiSollSize = (UInt32)iSoll;
            lMem.uiByteSize = (UInt32)iByteCount;
            lMem.pByteBuffer = new byte[iSoll];
            MemSetBuffer(ref lMem.pByteBuffer, 0, iSoll);
            // iByteCount cannot exceed iSoll because out-of-range writes are dropped, so in
            // practice only the non-zero test decides whether data is copied.
            if ((iByteCount > 0) && iByteCount <= iSoll)
            {
                for (int iT = 0; iT < iByteCount; iT++)
                {
                    lMem.pByteBuffer[iT] = bTemp[iT];
                }
                lMem.uiByteSize = (UInt32)iByteCount;
                // When b2G is set, the expected size is cut down to the bytes actually read, so
                // uiSollSize equals uiByteSize.
                if (b2G) lMem.uiSollSize = (UInt32)iByteCount;
                strListDebug.Insert(0, "Read " + sEFName + " io :" + lMem.uiByteSize.ToString() + " Code:" + sSW1);
                sMeldung = "IO Have Read:" + iByteCount.ToString();
            }
            CardDataList.Add(lMem);
            iIstWork++;            
            return iRekReturn;
        }

        /// <summary>
        /// Reads file 0504 in three phases: two bytes at offset 0, two bytes at offset 2, then
        /// chunks from offset 4 with a shrinking step until the card signals the end. The result is
        /// stored in CardDataList as a 13780-byte record named "EF_Driver_Activity_Data". Returns 0
        /// if the select or either header read fails. Otherwise it returns 1, whatever ended the
        /// chunk loop.
        /// </summary>
        public int ReadDriverActivity()
        {
            int iRekReturn = 0;
            int iRet = 0;
            string sCode = "";
            string sSW1 = "";
            string sSW2 = "";
            string sFile = "0504";
            int iStepSize = 240;
            int iSizeInfo = 300;
            byte[] bInfo = new byte[iSizeInfo];
            MemSetBuffer(ref bInfo, 0, iSizeInfo);

            int iTemp = 2;
            int iSizeTemp = 2;
            // The 16384-byte assembly buffer is larger than the 13780 bytes stored at the end.
            byte[] bTemp = new byte[16384];
            MemSetBuffer(ref bTemp, 0, 16384);

            int iByteCount = 0;

            int iSizeFile = iSizeInfo;
            strListDebug.Insert(0, "Sel Driver_Activity_Data");
            // Here the fourth SetFile argument is sSW2, where the other methods pass a message
            // string.
            iRet = SetFile(sFile, ref iSizeFile, ref sSW1, ref sSW2);
            strListDebug.Insert(0, "Sel Driver_Activity_Data Code:" + sSW1);
            if (iRet < 0) return iRekReturn;

            iTemp = 2;
            MemSetBuffer(ref bInfo, 0, iSizeInfo);
            iSizeTemp = iSizeInfo;

            // The first header read requests two bytes (iTemp = 2) from offset 0 into bTemp[0] and
            // bTemp[1]. Only a negative result counts as failure here; the status word is not
            // checked, unlike in the chunk loop.
            iRet = ReadFileSep(0, ref iTemp, ref bInfo, ref iSizeTemp, ref sSW1, ref sSW2);

            if (iRet >= 0)
            {
                iIstWork++;
                for (int iTmpInfo = 0; iTmpInfo < iSizeTemp; iTmpInfo++)
                {
                    try
                    {
                        bTemp[iTmpInfo] = bInfo[iTmpInfo];
                        iByteCount++;
                    }
                    catch (Exception exSet) { sCode = exSet.Message; if (sCode.Length > 0) sCode = ""; }
                }
                strListDebug.Insert(0, "Read Step H1 Size:" + iByteCount.ToString());
            }
            else { strListDebug.Insert(0, "Read Step H1 Error:"+sSW1); return iRekReturn; }

            iTemp = 2;
            MemSetBuffer(ref bInfo, 0, iSizeFile);
            iSizeTemp = 300;
            sSW1 = "";
            sSW2 = "";
            iSizeTemp = iSizeInfo;

            // The second header read, at offset 2, is copied to bTemp[2] onward; its copy loop
            // increments iIstWork once per byte rather than once per read.
            iRet = ReadFileSep(2, ref iTemp, ref bInfo, ref iSizeTemp, ref sSW1, ref sSW2);

            if (iRet >= 0)
            {

                for (int iTmpInfo = 0; iTmpInfo < iSizeTemp; iTmpInfo++)
                {
                    iIstWork++;
                    try
                    {
                        bTemp[iTmpInfo + 2] = bInfo[iTmpInfo];
                        iByteCount++;
                    }
                    catch (Exception exSet) { sCode = exSet.Message; if (sCode.Length > 0) sCode = ""; }
                }
                strListDebug.Insert(0, "Read Step H2 Size:" + iByteCount.ToString());
            }
            else { strListDebug.Insert(0, "Read Step H2 Error:" + sSW1); return iRekReturn; }

            int iTmpOffset = 4; //RecordArray Offset

            iStepSize = 240;
            int cntStep = 0;


            // This loop has the same shape as the one in ReadDriverFile. The ladder skips 144
            // (240, 120, 96, 48, 24, 12, 4, 2, 1) and there is no "6C" handling, so any status
            // other than "90 00", "67 00" or "6B 00" ends the loop.
            while (true)
            {
                MemSetBuffer(ref bInfo, 0, iSizeFile);
                iSizeTemp = iSizeFile;
                sSW2 = "";
                sSW1 = "";
                iSizeTemp = iSizeInfo;
                iTemp = iStepSize;
                

                iRet = ReadFileSep(iTmpOffset, ref iTemp, ref bInfo, ref iSizeTemp, ref sSW1, ref sSW2);
                if (iRet >= 0 && sSW1 == "90 00")
                {
                    iIstWork++;
                    strListDebug.Insert(0, "Have Temp Read Activity TempSize:" + iSizeTemp.ToString());
                    sCode = "";
                    cntStep++;
                    for (int iTmpInfo = 0; iTmpInfo < iSizeTemp; iTmpInfo++)
                    {
                        try
                        {
                            bTemp[iTmpInfo+ iTmpOffset] = bInfo[iTmpInfo];
                            iByteCount ++ ;
                        }
                        catch (Exception exSet) { sCode = exSet.Message; if(sCode.Length > 0) sCode = ""; }
                    }
                    strListDebug.Insert(0, "Have Read Activity " + cntStep + " StepSize:" + iStepSize + " Size:" + iByteCount + " Ges:"+ iByteCount);

                    iTmpOffset += iSizeTemp;
                    if (iSizeTemp != iStepSize) sCode = "";
                }
                else
                {
                    if (sSW1 == "67 00")
                    {

                        if (iStepSize == 240)
                        {
                            iStepSize = 120; strListDebug.Insert(0, "SetStep 240 -> 120 " + cntStep);
                        }
                        else if (iStepSize == 120)
                        {
                            iStepSize = 96; strListDebug.Insert(0, "SetStep 120 -> 96 " + cntStep);
                        }
                        else if (iStepSize == 96)
                        {
                            iStepSize = 48; strListDebug.Insert(0, "SetStep 96 -> 48 " + cntStep);
                        }
                        else if (iStepSize == 48)
                        {
                            iStepSize = 24; strListDebug.Insert(0, "SetStep 48 -> 24 " + cntStep);
                        }
                        else if (iStepSize == 24)
                        {
                            iStepSize = 12; strListDebug.Insert(0, "SetStep 24 -> 12 " + cntStep);
                        }
                        else if (iStepSize == 12)
                        {
                            iStepSize = 4; strListDebug.Insert(0, "SetStep 12 -> 4 " + cntStep);
                        }
                        else if (iStepSize == 4)
                        {
                            iStepSize = 2; strListDebug.Insert(0, "SetStep 4 -> 2 " + cntStep);
                        }
                        else if (iStepSize == 2)
                        {
                            iStepSize = 1; strListDebug.Insert(0, "SetStep 2 -> 1 " + cntStep);
                        }
                        else if (iStepSize == 1) { iStepSize = 0; strListDebug.Insert(0, "SetStep 1 -> 0 Break " + cntStep); break; }
                        continue;
                    }
                    else if (sSW1 == "6B 00") { strListDebug.Insert(0, "End File Break " + cntStep); iRekReturn = 1; break; }
                    strListDebug.Insert(0, "Break Unkown Code:" + sSW1 + " Last Read:" + iSizeTemp.ToString() + " " + cntStep);
                    break;
                }
               
            }

            string sName = "Driver_Activity_Data";
            // The stored size is fixed, however many bytes were actually read.
            int iSoll = 13780;
            stCardMemory lMem = new stCardMemory();
            lMem.Clear();
            lMem.EFName = "EF_" + sName;
            lMem.iDDDIndex = int.Parse(sFile, System.Globalization.NumberStyles.HexNumber);
            lMem.uiSollSize = (UInt32)iSoll;
            lMem.uiByteSize = (UInt32)iByteCount;
            lMem.pByteBuffer = new byte[iSoll];
            MemSetBuffer(ref lMem.pByteBuffer, 0, iSoll);
            // If more than 13780 bytes were gathered, nothing is copied: the buffer stays all zero
            // and uiByteSize keeps the raw count.
            if ((iByteCount > 0) && iByteCount <= iSoll)
            {
                for (int iT = 0; iT < iByteCount; iT++)
                {
                    lMem.pByteBuffer[iT] = bTemp[iT];
                }
                // After a copy the size is reported as the full 13780 rather than the bytes read;
                // any unread tail stays zero.
                lMem.uiByteSize = (UInt32)iSoll;
                strListDebug.Insert(0, "Read " + sName + " io :" + lMem.uiByteSize.ToString() + " Code:" + sSW1);
            }
            CardDataList.Add(lMem);
            iIstWork++;
            iRekReturn = 1;
            return iRekReturn;
        }

        /// <summary>
        /// Reads iSize bytes from file offset iOffsetEX in fixed steps of iStep_Size, then does one
        /// shorter read for the remainder. For example, iSize 500 with step 240 gives reads of 240
        /// at iOffsetEX and at iOffsetEX+240, then 20 bytes at iOffsetEX+480. A step size of 0
        /// throws DivideByZeroException on the first line. Returns the result of the last SetFile
        /// or ReadFileSep call.
        /// </summary>
        public int SelReadDriverBig(string sEFName, string sAdr, int iOffsetEX, int iSize, int iStep_Size, ref string sMeldung)
        {
            int iRekReturn = 0;
            int iRet = 0;
            string sCode = "";
            int iStepSize = iStep_Size;
            int iSteps = iSize / iStepSize;
            int iModuloSize = iSize % iStepSize;
            // The assembly buffer is 32768 bytes; in the main loop, writes past its end are caught
            // and dropped.
            byte[] bTemp = new byte[32768];
            MemSetBuffer(ref bTemp, 0, 32768);
            byte[] bInfo = new byte[300];
            MemSetBuffer(ref bInfo, 0, 300);

            int iSizeLimit = 300; //Limit 300

            int iByteCount = 0;

            int iStepSizeFlag = iStepSize;
            int iSecSize = iStepSize;

            string sSW1 = "";

            strListDebug.Insert(0, "Sel " + sEFName);
            // iSizeLimit goes in as 300 by reference, so SetFile may change it.
            iRet = SetFile(sAdr, ref iSizeLimit, ref sSW1, ref sMeldung);
            bool bIOErr = false;
            if (iRet >= 0)
            {
                strListDebug.Insert(0, "Read " + sEFName);
                for (int iStepCount = 0; iStepCount < iSteps; iStepCount++)
                {
                    // The "+1" in the displayed step total counts the remainder read, even when
                    // iModuloSize is 0.
                    strListDebug.Insert(0, "Read Step " + (iStepCount + 1) + "|" + (iSteps + 1) + " StepSize=" + iStepSize);
                    iSecSize = 300;
                    iSizeLimit = iStepSize;

                    iStepSizeFlag = iStepSize;
                    MemSetBuffer(ref bInfo, 0, 300);
                    // iSecSize goes in as the 300-byte capacity and is read back as the received
                    // count; iStepSizeFlag carries the requested length, which is reset before
                    // each call because it is passed by reference.
                    iRet = ReadFileSep(iStepCount * iStepSize + iOffsetEX, ref iStepSizeFlag, ref bInfo, ref iSecSize, ref sSW1 ,ref sMeldung);

                    if (iRet >= 0)
                    {
                        for (int iTmpInfo = 0; iTmpInfo < iSecSize; iTmpInfo++)
                        {
                            try
                            {
                                // Each chunk is placed at its nominal position iStepCount *
                                // iStepSize rather than at the running count iByteCount.
                                bTemp[iStepCount * iStepSize + iTmpInfo] = bInfo[iTmpInfo];
                            }
                            catch (Exception exSet) { sCode = exSet.Message; if (sCode.Length > 0) sCode = ""; }
                        }
                        iByteCount += iSecSize;
                        strListDebug.Insert(0, "Have Read Step " + (iStepCount + 1) + "|" + (iSteps + 1) + " Byte:" + iByteCount + "|" + iSize + " Code:"+sSW1+" Tmp:"+iSecSize);
                    }
                    else {
                        strListDebug.Insert(0, "Read " + sEFName + " not io : Step: " + (iStepCount + 1) + "|" + (iSteps + 1) + " Byte:" + iByteCount+"|"+iSize + " Code:" + sSW1);
                        // The first failed step stops all further reads, including the remainder
                        // read.
                        bIOErr = true; break;
                    }
                }

                if (bIOErr == false)
                {
                    // The remainder read requests iModuloSize bytes at offset iSteps * iStepSize +
                    // iOffsetEX.
                    if (iModuloSize > 0)
                    {
                        iStepSizeFlag = iModuloSize;
                        MemSetBuffer(ref bInfo, 0, 300);

                        iSecSize = 300;

                        iRet = ReadFileSep(iSteps * iStepSize + iOffsetEX, ref iStepSizeFlag, ref bInfo, ref iSecSize, ref sSW1, ref sMeldung);
                        if (iRet >= 0)
                        {
                            for (int iTmpInfo = 0; iTmpInfo < iSecSize; iTmpInfo++)
                            {
                                bTemp[iSteps * iStepSize + iTmpInfo] = bInfo[iTmpInfo];
                            }
                            iByteCount += iSecSize;
                        }
                        else {
                            strListDebug.Insert(0, "Read " + sEFName + " not io : step: last");
                            bIOErr = true; }
                    }
                }
            }
            else { strListDebug.Insert(0, "Read " + sEFName + " not io :"); bIOErr = true; }

            // The record is appended in every case. After any error its buffer stays zero and
            // uiByteSize is 0, while uiSollSize still shows the requested size.
            stCardMemory lMem = new stCardMemory();
            lMem.Clear();
            lMem.EFName = "EF_" + sEFName;
            lMem.iDDDIndex = int.Parse(sAdr, System.Globalization.NumberStyles.HexNumber);
            lMem.uiSollSize = (UInt32)iSize;
            lMem.uiByteSize = 0;
            // The buffer length is the sum of the received sizes, not iSize.
            lMem.pByteBuffer = new byte[iByteCount];
            MemSetBuffer(ref lMem.pByteBuffer, 0, iByteCount);
            if (bIOErr == false)
            {
                for (int iT = 0; iT < iByteCount; iT++)
                {
                    lMem.pByteBuffer[iT] = bTemp[iT];
                }
                lMem.uiByteSize = (UInt32)(iByteCount);
                strListDebug.Insert(0, "Read " + sEFName + " io :" + lMem.uiByteSize.ToString() + " Code:" + sSW1);
            }
            CardDataList.Add(lMem);
            // The return value is whatever the last device call gave, so a failed select or read
            // passes that call's negative value through.
            iRekReturn = iRet;
            return iRekReturn;
        }
        /// <summary>
        /// Reads a small file with a single ReadFileSep call from offset 0. Returns 0 when SetFile
        /// returned exactly 1, whether or not the read worked, and -1 otherwise. A record is
        /// appended only on the 0 path, so Read_WorkshopCard can take a non-negative result to mean
        /// the newest CardDataList entry belongs to this file.
        /// </summary>
        public int SelReadDriver(string sEFName, string sAdr, int iSize, ref string sMeldung)
        {
            int iRekReturn = 0;
            int iRet = 0;
            int iRetSetFile = 300;
            string sCode = "00 00";
            // Despite its name, iReadOffset holds the requested length iSize; it is passed by
            // reference, so the call may change it, and its final value sizes the record buffer.
            int iReadOffset = iSize;
            int iByteCount = 0;
            byte[] bTemp = new byte[32768];
            MemSetBuffer(ref bTemp, 0, 32768);

            strListDebug.Insert(0,"Sel " +sEFName);
            iRet = SetFile(sAdr, ref iRetSetFile, ref sCode, ref sMeldung);
            // This method requires SetFile to return exactly 1, which is stricter than the iRet >=
            // 0 tests in the other readers.
            if (iRet == 1)
            {
                sMeldung = "";
                MemSetBuffer(ref bTemp, 0, 32768);
                iByteCount = 300;
                sCode = "00 00";
                strListDebug.Insert(0, "read " + sEFName);
                // The read goes straight into the 32768-byte bTemp with no intermediate buffer;
                // iByteCount goes in as 300 and its returned value is the count that gets copied.
                iRet = ReadFileSep(0, ref iReadOffset, ref bTemp, ref iByteCount, ref sCode, ref sMeldung);

                stCardMemory lMem = new stCardMemory();
                lMem.Clear();
                lMem.EFName = "EF_" + sEFName;
                lMem.iDDDIndex = int.Parse(sAdr, System.Globalization.NumberStyles.HexNumber);
                lMem.uiSollSize = (UInt32)iReadOffset;
                lMem.uiByteSize = 0;
                lMem.pByteBuffer = new byte[iReadOffset];
                MemSetBuffer(ref lMem.pByteBuffer, 0, iReadOffset);
                // Here success needs a positive result; on 0 or below the record stays empty with
                // uiByteSize 0.
                if (iRet > 0)
                {
                    for (int iT = 0; iT < iByteCount; iT++)
                    {
                        lMem.pByteBuffer[iT] = bTemp[iT];
                    }
                    lMem.uiByteSize = (UInt32)iByteCount;
                    strListDebug.Insert(0, "Read " + sEFName + " io :" + lMem.uiByteSize.ToString() + " Code:" + sCode);
                }
                CardDataList.Add(lMem);


            }
            else { strListDebug.Insert(0, "Read "+ sEFName+" not io :"); iRekReturn = -1; }
            return iRekReturn;
        }
        /// <summary>
        /// Reads the workshop card files in a fixed order, storing each in CardDataList, then
        /// builds the output path sDDDFile from the Identification fields and DTStart. After each
        /// successful read the file is selected again and MakeSignatur is called with a fresh
        /// 300-byte buffer. iSollWork (270) is the target total: iIstWork is set to fixed
        /// checkpoint values between files, and the readers increment it in between.
        /// </summary>
        public int Read_WorkshopCard()
        {
            int iRekReturn = 0;
            int iRet = 0;
            string sCode = "";
            string sWork = "";
            strListUser.Insert(0, "Read Workshopcard");
            strListDebug.Insert(0, "Read Workshopcard");
            iSollWork = 270;
            iIstWork = 16;
            byte[] bTemp = new byte[32768];
            
            MemSetBuffer(ref bTemp, 0, 32768);
            byte[] bInfo = new byte[300];
            MemSetBuffer(ref bInfo, 0, 300);
            int iSizeInfo = 300;
            string sNullParam = "";
            string sEFName = "";

            // Lesen EF CA
            sEFName = "CA_Certificate";
            // iRekReturn also serves as the by-reference size argument of each reselect and is set
            // to 0x80 before every call, so the method finally returns whatever the last executed
            // SetFile left in it.
            iRet = SelReadDriver(sEFName, "c108", 194, ref sWork);
            if (iRet >= 0)
            {
                iRekReturn = 0x80;
                iRet = SetFile("c108", ref iRekReturn, ref sNullParam, ref sWork);
              
                MemSetBuffer(ref bInfo, 0, 300);
                iSizeInfo = 300;
                iRet = MakeSignatur(sEFName, "c108", ref bInfo,ref iSizeInfo,ref sNullParam);
                // The first three blocks reset iRet to 0 after the signature; later blocks leave
                // the MakeSignatur result in iRet until the next read overwrites it.
                iRet = 0;
            }
            // Lesen EF CA ok
            iIstWork = 16;
            // Lesen EF Card certi
            sEFName = "Card_Certificate";
            iRet = SelReadDriver(sEFName, "c100", 194, ref sWork);
            if (iRet >= 0)
            {
                iRekReturn = 0x80;
                iRet = SetFile("c100", ref iRekReturn, ref sNullParam, ref sWork);
               
                MemSetBuffer(ref bInfo, 0, 300);
                iSizeInfo = 300;
                iRet = MakeSignatur(sEFName, "c100", ref bInfo, ref iSizeInfo, ref sNullParam);
                iRet = 0;
            }
            // Lesen EF Card certi ok
            iIstWork = 19;
            // Lesen EF App Data 
            sEFName = "Application_Identification";
            iRet = SelReadDriver(sEFName, "0501", 11, ref sWork);
            if (iRet >= 0)
            {
                iRekReturn = 0x80;
                iRet = SetFile("0501", ref iRekReturn, ref sNullParam, ref sWork);
              
                MemSetBuffer(ref bInfo, 0, 300);
                iSizeInfo = 300;
                iRet = MakeSignatur(sEFName, "0501", ref bInfo, ref iSizeInfo, ref sNullParam);
                iRet = 0;
            }
            // Lesen EF App Data 
            iIstWork = 22;
            // Identification
            sEFName = "Identification";
            iRet = SelReadDriver(sEFName, "0520", 211, ref sWork);
            iIstWork = 24;
            if (iRet >= 0)
            {
                // The newest entry is the Identification record, because SelReadDriver returns a
                // non-negative value only after appending it.
                stCardMemory lReadIdent = CardDataList[CardDataList.Count - 1];
                sCode = "";
                // Four fixed 35-byte text fields are taken from the record: bytes 66..100 become
                // the firm name, 102..136 the address, 138..172 the surname and 174..208 the first
                // name. Bytes 101, 137 and 173 are not read. Each byte is cast straight to a char,
                // and the result is trimmed of surrounding whitespace.
                for (int ix = 66; ix < 101; ix++) sCode = sCode + (char)lReadIdent.pByteBuffer[ix];
                sFirmName = sCode.TrimStart().TrimEnd();
                sCode = "";
                for (int ix = 102; ix < 137; ix++) sCode = sCode + (char)lReadIdent.pByteBuffer[ix];
                sFirmAdress = sCode.TrimStart().TrimEnd();
                sCode = "";
                for (int ix = 138; ix < 173; ix++) sCode = sCode + (char)lReadIdent.pByteBuffer[ix];
                sHolderSurName = sCode.TrimStart().TrimEnd();
                sCode = "";
                for (int ix = 174; ix < 209; ix++) sCode = sCode + (char)lReadIdent.pByteBuffer[ix];
                sHolderFirstName = sCode.TrimStart().TrimEnd();

                strListUser.Insert(0, "Adresse:" + sFirmAdress); strListDebug.Insert(0, "Adresse:" + sFirmAdress);
                strListUser.Insert(0, "Firma:" + sFirmName); strListDebug.Insert(0, "Firma:" + sFirmName);
                strListUser.Insert(0, "Nutzer:" + sHolderFirstName + " " + sHolderSurName); strListDebug.Insert(0, "Nutzer:" + sHolderFirstName + " " + sHolderSurName);
                iIstWork = 25;
            }
            // This second test repeats the first, so the reselect and signature also run only
            // after a successful Identification read.
            if (iRet >= 0)
            {
                iRekReturn = 0x80;
                iRet = SetFile("0520",ref iRekReturn, ref sNullParam, ref sWork);
                
                MemSetBuffer(ref bInfo, 0, 300);
                iSizeInfo = 300;
                iRet = MakeSignatur(sEFName,"0520", ref bInfo,ref iSizeInfo,ref sNullParam);
            }// Ok
            sEFName = "Card_Download";
            // Card_Download is read as a two-byte file.
            iRet = SelReadDriver(sEFName, "0509", 2, ref sWork);
            if (iRet >= 0)
            {
                iRekReturn = 0x80;
                iRet = SetFile("0509",ref iRekReturn
                    , ref sNullParam, ref sWork);
               
                MemSetBuffer(ref bInfo, 0, 300);
                iSizeInfo = 300;
                iRet = MakeSignatur(sEFName, "0509", ref bInfo, ref iSizeInfo, ref sNullParam);
            }// Ok
            iIstWork = 26;

             sEFName = "Calibration";
            // ReadDriverFile never returns a negative value, so the reselect and signature always
            // follow a file read this way.
            iRet = ReadDriverFile(sEFName, "050A", 26778, ref sWork);
            if (iRet >= 0)
            {
                iRekReturn = 0x80;
                iRet = SetFile("050A", ref iRekReturn, ref sNullParam, ref sWork);
                
                MemSetBuffer(ref bInfo, 0, 300);
                iSizeInfo = 300;
                iRet = MakeSignatur(sEFName, "050A", ref bInfo, ref iSizeInfo, ref sNullParam);
            }// K
            // The counter jumps to 200 after this read, the largest expected file at 26778 bytes.
            iIstWork = 200;

            sEFName = "Sensor_Installation_Data";
            iRet = SelReadDriver(sEFName, "050B", 16, ref sWork);
            if (iRet >= 0)
            {
                iRekReturn = 0x80;
                iRet = SetFile("050B",ref iRekReturn
                    , ref sNullParam, ref sWork);
                
                MemSetBuffer(ref bInfo, 0, 300);
                iSizeInfo = 300;
                iRet = MakeSignatur(sEFName, "050B", ref bInfo, ref iSizeInfo, ref sNullParam);
            }// K
            iIstWork = 210;
            sEFName = "Events_Data";
            iRet = ReadDriverFile(sEFName, "0502", 432, ref sWork);
            if (iRet >= 0)
            {
                iRekReturn = 0x80;
                iRet = SetFile("0502", ref iRekReturn, ref sNullParam, ref sWork);
                
                MemSetBuffer(ref bInfo, 0, 300);
                iSizeInfo = 300;
                iRet = MakeSignatur(sEFName, "0502", ref bInfo, ref iSizeInfo, ref sNullParam);
            }// K
            iIstWork = 220;
            sEFName = "Faults_Data";
            iRet = ReadDriverFile(sEFName, "0503", 288, ref sWork);
            if (iRet >= 0)
            {
                iRekReturn = 0x80;
                iRet = SetFile("0503", ref iRekReturn, ref sNullParam, ref sWork);
                
                MemSetBuffer(ref bInfo, 0, 300);
                iSizeInfo = 300;
                iRet = MakeSignatur(sEFName, "0503", ref bInfo, ref iSizeInfo, ref sNullParam);
            }
            iIstWork = 230;
            sEFName = "Driver_Activity_Data";//0x0504
            // Driver activity is read here by ReadDriverFile with an expected size of 496 bytes.
            iRet = ReadDriverFile(sEFName, "0504", 496, ref sWork);
            if (iRet >= 0)
            {
                iRekReturn = 0x80;
                iRet = SetFile("0504", ref iRekReturn, ref sNullParam, ref sWork);
               
                MemSetBuffer(ref bInfo, 0, 300);
                iSizeInfo = 300;
                iRet = MakeSignatur(sEFName, "0504", ref bInfo, ref iSizeInfo, ref sNullParam);
            }

            iIstWork = 240;
            sEFName = "Vehicle_Used";
            iRet = ReadDriverFile(sEFName, "0505", 250, ref sWork);
            if (iRet >= 0)
            {
                iRekReturn = 0x80;
                iRet = SetFile("0505", ref iRekReturn, ref sNullParam, ref sWork);
                
                MemSetBuffer(ref bInfo, 0, 300);
                iSizeInfo = 300;
                iRet = MakeSignatur(sEFName, "0505", ref bInfo, ref iSizeInfo, ref sNullParam);
            }
            iIstWork = 250;
            sEFName = "Places";
            iRet = SelReadDriver(sEFName, "0506", 81, ref sWork);
            if (iRet >= 0)
            {
                iRekReturn = 0x80;
                iRet = SetFile("0506", ref iRekReturn, ref sNullParam, ref sWork);
               
                MemSetBuffer(ref bInfo, 0, 300);
                iSizeInfo = 300;
                iRet = MakeSignatur(sEFName, "0506", ref bInfo, ref iSizeInfo, ref sNullParam);
            }
            iIstWork = 255;
            sEFName = "Current_Usage";
            iRet = SelReadDriver(sEFName, "0507", 19, ref sWork);
            if (iRet >= 0)
            {
                iRekReturn = 0x80;
                iRet = SetFile("0507", ref iRekReturn, ref sNullParam, ref sWork);
                
                MemSetBuffer(ref bInfo, 0, 300);
                iSizeInfo = 300;
                iRet = MakeSignatur(sEFName, "0507", ref bInfo, ref iSizeInfo, ref sNullParam);
            }
            iIstWork = 260;
            sEFName = "Control_Activity_Data";
            iRet = SelReadDriver(sEFName, "0508", 46, ref sWork);
            if (iRet >= 0)
            {
                iRekReturn = 0x80;
                iRet = SetFile("0508", ref iRekReturn, ref sNullParam, ref sWork);
                
                MemSetBuffer(ref bInfo, 0, 300);
                iSizeInfo = 300;
                iRet = MakeSignatur(sEFName, "0508", ref bInfo, ref iSizeInfo, ref sNullParam);
            }
            iIstWork = 265;
            sEFName = "Spezial_Conditions";
            iRet = SelReadDriver(sEFName, "0522", 10, ref sWork);
            if (iRet >= 0)
            {
                iRekReturn = 0x80;
                iRet = SetFile("0522", ref iRekReturn, ref sNullParam, ref sWork);
              
                MemSetBuffer(ref bInfo, 0, 300);
                iSizeInfo = 300;
                iRet = MakeSignatur(sEFName, "0522", ref bInfo, ref iSizeInfo, ref sNullParam);
            }// K
            iIstWork = 270;

            // The file name is "WC_" followed by the firm name, surname and first name, each
            // passed through ToFileNamePart, then DTStart formatted as yyyy-MM-dd_HH-mm-ss and the
            // ".ddd" extension, all under sWorkPath. If the Identification read failed, these
            // three fields keep whatever values they held before this method ran.
            sDDDFile = sWorkPath + "\\WC_" + ToFileNamePart(sFirmName) + "_" + ToFileNamePart(sHolderSurName) + "_" + ToFileNamePart(sHolderFirstName) + "_" + DTStart.ToString("yyyy-MM-dd_HH-mm-ss") + ".ddd";
            iIstWork = 270;
            return iRekReturn;
        }
    }
}
