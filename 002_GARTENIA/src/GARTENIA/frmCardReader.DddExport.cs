using System;
using System.Collections.Generic;
using System.IO;
using System.Windows.Forms;
using GARTENIA.Tacho;

namespace GARTENIA
{
    /// <summary>
    /// Eine gelesene Datei der Karte bzw. deren Signatur (nSig = 1)
    /// </summary>
    public struct stCardMemory
    {
        public string EFName;
        public int iDDDIndex;
        public uint uiSollSize;
        public uint uiByteSize;
        public byte[] pByteBuffer;
        public int nSig;

        public void Clear()
        {
            EFName = "";
            iDDDIndex = 0;
            uiSollSize = 0;
            uiByteSize = 0;
            pByteBuffer = null;
            nSig = 0;
        }
    }

    public partial class frmCardReader : Form
    {
        /// <summary>
        /// Schreibt eine Zeile in die Logdatei im Containerverzeichnis
        /// </summary>
        /// <param name="sText"></param>
        /// <param name="iNumber"></param>
        public void WriteLog(string sText, int iNumber)
        {
            Logging.WriteLog(sWorkPath + "\\CReader.log", Logging.Severity.Information, iNumber, sText);
        }

        /// <summary>
        /// Markiert die laufende Sitzung mit dem Kartenleser
        /// </summary>
        public void StartBBCardReader()
        {
            bBBCardReader = true;
        }

        public void StopBBCardReader()
        {
            bBBCardReader = false;
        }

        /// <summary>
        /// Beendet die Sitzung und die Kartenkommunikation nach einem Fehler
        /// </summary>
        public void KillByBBCardReader()
        {
            StopBBCardReader();
            Stop_Reader();
        }

        /// <summary>
        /// Schreibt die gelesenen Dateien in Lesereihenfolge als DDD-Datei (sDDDFile) und, außer bei "DDD" allein,
        /// als Container unter sWorkPath\EU (sDLCFile). Der Anhang ist nSig, bei Generation 2 um 2 erhöht.
        /// </summary>
        /// <returns>0 wenn geschrieben, sonst kleiner 0</returns>
        public int Make_DDD()
        {
            int iRet = -1;
            sDLCFile = "";
            if (sDDDFile.Length <= 0)
            {
                return iRet;
            }
            DDDExportList = new List<stCardMemory>();
            foreach (stCardMemory sData in CardDataList)
            {
                stCardMemory sExport = sData;
                if (sExport.EFName.IndexOf("2G_") >= 0)
                {
                    sExport.nSig += 2;
                }
                DDDExportList.Add(sExport);
            }
            byte[] buffer = null;
            ulong bufferLen = 0;
            iRet = MakeContainerBuffer(ref buffer, ref bufferLen);
            if (iRet < 0)
            {
                return iRet;
            }
            FileStream fs = File.Create(sDDDFile);
            fs.Write(buffer, 0, (int)bufferLen);
            fs.Close();
            if (!RB_DDD.Checked)
            {
                long nBuffer = (long)bufferLen;
                byte[] trep6daten = Crypte(ref buffer, ref nBuffer, true);
                sDLCFile = sWorkPath + "\\EU\\" + Path.GetFileNameWithoutExtension(sDDDFile) + ".dlc";
                iRet = MakeContainer(sDLCFile, ref trep6daten, bufferLen);
            }
            return iRet;
        }
    }
}
