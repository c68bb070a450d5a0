/*
 * Finds a smart card in a PC/SC reader, connects to it and hands the reading on to Read_Master,
 * while reporting progress in two text boxes and a progress bar. On load the form reads the
 * container directory from the registry and creates it. frmCardReader_Shown then parses the /F:,
 * /A:, /H:, /S:, /L: and /NoAutoRead call parameters and may start reading at once. A start click
 * launches RunThread on a worker thread, which calls Start_Reader and afterwards Stop_Reader.
 * Worker and UI share public fields and the two message lists, which timRefMy copies, together
 * with the iIstWork/iSollWork ratio, onto the controls on every tick.
 */
using GS.PCSC;
using GS.SCard;
using GS.SCard.Const;
using Microsoft.Win32;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Management;
using System.Text;
using System.Threading;
using System.Windows.Forms;

namespace GARTENIA
{
	public partial class frmCardReader : Form
	{
		/// <summary>
		/// Worker thread running RunThread. A new one is created on each start click, and
		/// ButExit_Click aborts it.
		/// </summary>
		private Thread CardTH;

		private Thread BBCardTH;

		private bool bFoundF;

		private bool bFoundA;

		/// <summary>
		/// Set to true in frmCardReader_Shown only by a /F: parameter, and cleared by /NoAutoRead.
		/// When it is true the form starts reading by itself.
		/// </summary>
		public bool bHaveParam;

		/// <summary>
		/// Call parameters evaluated by frmCardReader_Shown. When this is null, no parameter is
		/// evaluated and the window size is not changed there.
		/// </summary>
		public string[] sParamList;

		public bool bParamHidden;

		public string sAppPath = "";

		/// <summary>
		/// Container directory. frmCardReader_Load overwrites it from the registry, and it is also
		/// the folder that receives CReader_TempData.log.
		/// </summary>
		public string sWorkPath = "C:\\GARTENIA\\Daten\\Container";

		public string sWorkPathReg = "";

		public string sParamFile = "InfoOut.txt";

		public string sParamTitel = "GARTENIA-Kartenleser G2";

		public bool bParamDLC = true;

		/// <summary>
		/// Only 5 or 10 are set here: /L:10 gives 10 and any other /L: value gives 5.
		/// </summary>
		public int iSecurLevel = 5;

		/// <summary>
		/// Container format from /S:. 0 and 1 select the DLC radio button, 2 selects DDD and 3
		/// selects both. It stays 0 without /S:.
		/// </summary>
		public int iSecFile;

		/// <summary>
		/// Keeps the polling loops in Start_Reader running. A stop click or the end of RunThread
		/// clears it, and timRefMy uses it for the start button caption.
		/// </summary>
		public bool bStartRun;

		public List<stCardMemory> CardDataList = null;

		private List<stCardMemory> DDDExportList = null;

		public int iCardType = 0;

		/// <summary>
		/// User messages, newest first because each entry is inserted at index 0. timRefMy copies
		/// the whole list into TBUserInfo.
		/// </summary>
		public List<string> strListUser = null;

		/// <summary>
		/// Debug messages, newest first. timRefMy copies them into TBDebugInfo.
		/// </summary>
		public List<string> strListDebug = null;

		/// <summary>
		/// Progress numerator. timRefMy shows iIstWork/iSollWork as a percentage clamped to 100.
		/// </summary>
		public uint iIstWork;

		/// <summary>
		/// Progress denominator. RunThread sets it to 200, so the steps 2 and 3 set in Start_Reader
		/// show as 1% and 2%, because 1.5 rounds to even.
		/// </summary>
		public uint iSollWork = 100u;

		/// <summary>
		/// Limit at which timSigStep stops counting iIstWork upward.
		/// </summary>
		public uint iSetMax = 100u;

		/// <summary>
		/// The constructor sets this to the form itself. RunThread reaches the message lists and
		/// Start_Reader through it.
		/// </summary>
		public frmCardReader oParent;

		/// <summary>
		/// True while a read is requested. It is set by ButStartReader_Click and cleared by a stop
		/// click, by exit and at the end of RunThread.
		/// </summary>
		public bool bTh_Run;

		/// <summary>
		/// True only while RunThread is inside its loop.
		/// </summary>
		public bool bTh_isRun;

		public DateTime DTStart;

		public DateTime DTEnde;

		private WinSCard WSCard;

		private PCSCReader PCSReader;

		/// <summary>
		/// Name of the reader that Start_Reader connected and activated. It stays empty if no
		/// connection succeeded, and then no reading takes place.
		/// </summary>
		private string sReader = "";

		/// <summary>
		/// Together with bReaderActivateCard, tells Stop_Reader which disconnect calls are still
		/// due.
		/// </summary>
		public bool bReaderConnect;

		public bool bReaderActivateCard;

		public int iSigType;

		public byte[] DDDBuffer;

		public int iDDDBufLen;

		public bool b2G;

		public bool bBBCardReader;

		public string sHolderSurName = "";

		public string sHolderFirstName = "";

		public string sFirmName = "";

		public string sFirmAdress = "";

		public string sUserWorkPath = "C:\\GARTENIA\\Daten\\Container";

        public string sDDDFile = "";

		public string sDDDFile2 = "";

		public string sDLCFile = "";

		public bool bTest;

		public bool SetRBOnlyGen1;

		private IContainer components = null;

		private TextBox TBDebugInfo;

		private Button ButExit;

		private Button ButStartReader;

		private ProgressBar PBWork;

		private TextBox TBUserInfo;

		private System.Windows.Forms.Timer timRefMy;

		private Button ButTest;

		private Panel PAFile;

		private RadioButton RB_DlcDdd;

		private RadioButton RB_DDD;

		private RadioButton RB_DLC;

		private Label label1;

		private Button ButInfoClear;

		private Panel PACGen;

		private Label LCardGen;

		private RadioButton RBGen1_2;

		private RadioButton RBGen2;

		private RadioButton RBGen1;

		private System.Windows.Forms.Timer timSigStep;

		/// <summary>
		/// Window size when /F: triggers an automatic read. NSize is used otherwise.
		/// </summary>
		private Size PSize = new Size(415, 300);

		private Size NSize = new Size(541, 300);

		public int m_GesamtBytes = 1;

		/// <summary>
		/// Collects all call parameters separated by blanks. It starts non-empty, so a blank is
		/// added before the first parameter too.
		/// </summary>
		private string sParamOut = "Param in";

		public int iSleepMS = 50;




		public frmCardReader()
		{
			InitializeComponent();
			// RunThread works through oParent, so it must point at this form before any read
			// starts.
			oParent = this;
		}

		/// <summary>
		/// Legt die Listen und die Kartenleser-Objekte an, liest das Containerverzeichnis aus der Registrierung
		/// und legt das Verzeichnis samt Unterordner "EU" an
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void frmCardReader_Load(object sender, EventArgs e)
		{
			// The lists are created here, before frmCardReader_Shown and the timers use them.
			CardDataList = new List<stCardMemory>();
			CardDataList.Clear();
			strListUser = new List<string>();
			strListDebug = new List<string>();
			strListUser.Clear();
			strListDebug.Clear();
			WSCard = new WinSCard();
			PCSReader = new PCSCReader();
			TBDebugInfo.Text = "";
			// Sets sWorkPath from the registry, falling back to the default path.
			ReadRegWithTacho();
			string sDir = sWorkPath;
			// Ensures a trailing backslash. For example, 'C:\GARTENIA\Daten\Container' becomes
			// '...\Container\', so the subfolder becomes '...\Container\EU\'.
			if (sWorkPath.Substring(sWorkPath.Length - 1) != "\\")
			{
				sDir += "\\";
			}
			MakeWorkDir(sDir);
			string sDirEU = sDir + "EU\\";
			MakeWorkDir(sDirEU);
		}

		/// <summary>
		/// Beendet Thread, Timer und das Programm
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void frmCardReader_Leave(object sender, EventArgs e)
		{
			// Clears the run flag, stops both timers and exits the process with code 0. Unlike
			// ButExit_Click, it does not abort CardTH.
			bTh_Run = false;
			timRefMy.Enabled = false;
			timSigStep.Enabled = false;
			strListUser.Clear();
			strListDebug.Clear();
			CardDataList.Clear();
			bTh_Run = false;
			Environment.Exit(0);
		}

		/// <summary>
		/// Überprüft ob der übergebene Parameter ein gültiges Verzeichnis bzw. eine Datei in einem gültigen Verzeichnis enthält.
		/// Die Schalter /A:, /H:, /S:, /L: sowie alles ab dem letzten "/" werden vorher abgeschnitten.
		/// </summary>
		/// <param name="sPIn">Aufrufparameter</param>
		/// <param name="sWDir">Ausgabe des ermittelten Verzeichnisses</param>
		/// <param name="sOutFile">Ausgabe des ermittelten Dateinamens</param>
		/// <param name="sMessage">Meldungsausgabe im Falle einer fehlerhaften Parametereingabe</param>
		/// <returns>true wenn Verzeichnis bzw. Datei gültig</returns>
		private bool TestFParam(string sPIn, ref string sWDir, ref string sOutFile, ref string sMessage)
		{
			bool bOK = false;
			sMessage = "Test Parameter FALSE";
			sWDir = "";
			sOutFile = "";
			string sParam = "";
			string sRet = "";
			int l = 0;
			// Empty input returns false with the default message.
			if (sPIn.Length > 0)
			{
				sParam = sPIn;
				// Each marker is cut at its last occurrence, in this order, and the final '/'
				// removes everything from any remaining slash. Example: 'C:\Daten\out.txt
				// /A:Titel' loses ' /A:Titel', and Trim leaves 'C:\Daten\out.txt'. That is not a
				// directory, even with its last character dropped, so it splits at the last
				// backslash into directory 'C:\Daten' and file 'out.txt', provided that directory
				// exists.
				foreach (string sSwitch in new string[] { "/A:", "/H:", "/S:", "/L:", "/" })
				{
					// Schalter abschneiden, sodass nur der Pfad übrig bleibt
					l = sParam.LastIndexOf(sSwitch);
					if (l >= 0)
					{
						sRet = sParam.Substring(0, l);
						sParam = sRet;
					}
				}
				sRet = sParam.Trim();
				sParam = sRet;
				// A path ending in a backslash or a quote is rejected before any directory check.
				if (sParam[sParam.Length - 1] == '\\' || sParam[sParam.Length - 1] == '"')
				{
					sMessage = "Parameterfehler Datei oder Verzeichnis\r\n[" + sPIn + "]\r\nnicht plausiebel";
					return false;
				}
				// An existing directory gets the default output file name sParamFile.
				if (Directory.Exists(sParam))
				{
					sWDir = sParam;
					sOutFile = sParamFile;
					return true;
				}
				// The path with its last character removed is also accepted as a directory.
				if (Directory.Exists(sParam.Substring(0, sParam.Length - 1)))
				{
					sWDir = sParam.Substring(0, sParam.Length - 1);
					sOutFile = sParamFile;
					return true;
				}
				// Verzeichnis bis zum letzten Backslash, Rest ist der Dateiname
				l = sParam.LastIndexOf("\\");
				// Without any backslash the directory part is empty, so the check fails and the
				// parameter error message is returned.
				sRet = l >= 0 ? sParam.Substring(0, l) : "";
				if (Directory.Exists(sRet))
				{
					sWDir = sRet;
					sOutFile = sParam.Substring(l + 1, sParam.Length - l - 1);
					bOK = true;
				}
				else
				{
					sMessage = "Parameterfehler Datei oder Verzeichnis\r\n[" + sPIn + "]\r\nnicht plausiebel";
					bOK = false;
				}
			}
			return bOK;
		}

        /// <summary>
        /// Wertet die Aufrufparameter aus, setzt Position, Größe und Titel des Fensters
        /// und startet bei vorhandenen Parametern das Einlesen
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void frmCardReader_Shown(object sender, EventArgs e)
		{
            Location = new Point(5, 5);

            WriteLog("New Log", 1);
            strListDebug.Clear();
			strListUser.Clear();
			sAppPath = Path.GetDirectoryName(Application.ExecutablePath); //Ausgabe des Pfades wo die Exe liegt
			Point pTMP = TBDebugInfo.Location;
			Size sTMP = TBDebugInfo.Size;
			sHolderSurName = "";
			sHolderFirstName = "";
			string sWert = "";
			string sTMP2 = "";
			string sUserP = "";

			// The user box is placed at the debug box's position and size, so only one of the two
			// is visible. The test button and the DDD choice are hidden.
			TBDebugInfo.Location = pTMP;
			TBDebugInfo.Size = sTMP;
			TBDebugInfo.Visible = false;
			TBUserInfo.Location = pTMP;
			TBUserInfo.Size = sTMP;
			TBUserInfo.Visible = true;
			ButTest.Visible = false;
			RB_DDD.Visible = false;
			RB_DlcDdd.Checked = true;
			bHaveParam = false;

            if (sParamList != null)
            {
                bFoundF = false;
                bFoundA = false;
                foreach (string sParameter in sParamList)
                {
                    if (sParamOut.Length > 0)
                    {
                        sParamOut += " ";
                    }
                    sParamOut += sParameter;
                }

                // Parameters are evaluated in order, and one string may hold several switches
                // because each is found with IndexOf. /NoAutoRead only wins if it comes after the
                // last /F:, because /F: sets bHaveParam again.
                foreach (string sParameter in sParamList)
                {
                    sWert = sParameter;

                    // Verzeichnis in dem alle Container liegen
                    if (sWert.IndexOf("/F:") >= 0)
                    {
                        bFoundF = true;
                        bHaveParam = true;
                        // Replace removes every '/F:' from the value, so the rest of the string
                        // becomes the path.
                        sUserWorkPath = sWert.Replace("/F:", "");
                    }
                    // Fenstertitel
                    if (sWert.IndexOf("/A:") >= 0)
                    {
                        // The title runs from after '/A:' to the next '/' or the end, trimmed. For
                        // example, '/A:Leser 1 /H:1' gives 'Leser 1'.
                        int iFound = sWert.IndexOf("/A:") + 3;
                        sUserP = sWert.Substring(iFound, sWert.Length - iFound);
                        int nOtherParam = sUserP.IndexOf("/");
                        sParamTitel = sUserP.Substring(0, nOtherParam == -1 ? sUserP.Length : nOtherParam).Trim();
                        sUserP = "";
                    }
                    // Fenster unsichtbar
                    if (sWert.IndexOf("/H:") >= 0)
                    {
                        // The value is taken from position 3 on, that is, after a '/H:' at the
                        // start of the string. Only exactly '1' sets bParamHidden.
                        sTMP2 = sWert.Substring(3, sWert.Length - 3);
                        bParamHidden = sTMP2 == "1";
                    }
                    // Format der Containerdateien
                    if (sWert.IndexOf("/S:") >= 0)
                    {
                        bParamDLC = true;
                        // Only the single character after '/S:' counts. Any other character leaves
                        // iSecFile and the radio buttons unchanged, but bParamDLC is still set.
                        sTMP2 = sWert.Substring(sWert.IndexOf("/S:") + 3, 1);
                        switch (sTMP2)
                        {
                            case "0":
                            case "1":
                                //Containerdateien im DLC-Format
                                iSecFile = int.Parse(sTMP2);
                                RB_DLC.Checked = true;
                                break;
                            case "2":
                                //Containerdateien im DDD-Format
                                iSecFile = 2;
                                RB_DDD.Checked = true;
                                break;
                            case "3":
                                //Containerdateien im DLC- und DDD-Format
                                iSecFile = 3;
                                RB_DlcDdd.Checked = true;
                                break;
                        }
                    }
                    // Sicherheitslevel
                    if (sWert.IndexOf("/L:") >= 0)
                    {
                        // As with /H:, the value starts at position 3.
                        sTMP2 = sWert.Substring(3, sWert.Length - 3);
                        iSecurLevel = sTMP2 == "10" ? 10 : 5;
                    }
                    if (sWert.IndexOf("/NoAutoRead") >= 0)
                    {
                        bHaveParam = false;
                    }
                }

                // Auto-start setup: window size, title, hiding, the format radio button from
                // iSecFile and the selection of both card generations.
                if (bHaveParam)
                {
                    Size = bFoundF ? PSize : NSize;
                    if (sParamTitel.Length > 0)
                    {
                        Text = sParamTitel;
                    }
                    if (bParamHidden)
                    {
                        Hide();
                    }
                    if (iSecFile == 0 || iSecFile == 1)
                    {
                        RB_DLC.Checked = true;
                    }
                    if (iSecFile == 2)
                    {
                        RB_DDD.Checked = true;
                    }
                    if (iSecFile == 3)
                    {
                        RB_DlcDdd.Checked = true;
                    }
                    RBGen1_2.Checked = true;
                }
                else
                {
                    Size = NSize;
                }
            }

			//Zuweisen der Eigenschaften
			Text = Text + " [" + Application.ProductVersion + "]";


			if (bHaveParam)
			{
				// Starts reading exactly as a click on the start button would.
				ButStartReader_Click(this, new EventArgs());
			}
		}

        /// <summary>
        /// timRefMy überprüft die Fortschritte des Programmes und schreibt den aktuellen Fortschritt in die Anzeigen
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void timRefMy_Tick(object sender, EventArgs e)
		{
			// The timer stays off while the controls are rebuilt and is switched on again at the
			// end, so no tick starts before the redraw is done.
			timRefMy.Enabled = false;
			StringBuilder sUserInfo = new StringBuilder();
			string sWert = "";
			sUserInfo.Clear();
			// Both boxes are rebuilt completely from the lists, one line per entry.
			for (int i = 0; i < strListUser.Count; i++)
			{
				sUserInfo.Append(strListUser[i] + "\r\n");
			}
			sWert = sUserInfo.ToString();
			TBUserInfo.Text = sWert; // User textbox
			sUserInfo.Clear();
			sWert = "";
			for (int i = 0; i < strListDebug.Count; i++)
			{
				sUserInfo.Append(strListDebug[i] + "\r\n");
			}
			sWert = sUserInfo.ToString();
			TBDebugInfo.Text = sWert;
			TBDebugInfo.Refresh();
            // Debug textbox
            // rechnen des Infobalk für den Fortschritt
            int iVal = 0;
			// Example: iIstWork 3 of iSollWork 200 gives 1.5, Math.Round rounds that to even as 2,
			// and values above 100 are capped.
			double d = (double)iIstWork / (double)iSollWork * 100.0;
			iVal = (int)Math.Round(d, 0);
			if (iVal > 100)
			{
				iVal = 100;
			}
			PBWork.Value = iVal; // ist eine graphische Anzeige von iVal in Prozent String Fortschrittsanzeige
			PBWork.Refresh();
			// The generation radio buttons and the button caption are refreshed on every tick.
			SetRB();
			if (!bStartRun)
			{
				ButStartReader.Text = "Starte Reader";
			}
			else
			{
				ButStartReader.Text = "Stoppe Reader";
			}
			timRefMy.Enabled = true;
        }
        
        /// <summary>
        /// Countertimer für Anzeige der Arbeiten
        /// erhöht iIstWork um 1 bis iSetMax 
        /// iIstWork wird rechnerisch für den prozentualen Verlauf einer Verarbeitung gehandhabt
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void timSigStep_Tick(object sender, EventArgs e)
		{
			// Counts up by one per tick. On the tick that would pass iSetMax, the value is clamped
			// and the timer stays off; for example, with 100 the count stops at 100.
			timSigStep.Enabled = false;
			iIstWork++;
			if (iIstWork > iSetMax)
			{
				iIstWork = iSetMax;
			}
			else
			{
				timSigStep.Enabled = true;
			}
		}

		/// <summary>
		/// Beendet den BB-Cardreader, die Timer und den Lesethread und beendet das Programm mit Code 1
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void ButExit_Click(object sender, EventArgs e)
		{
			// Stops the BB reader, clears the run flags, stops the timers and aborts CardTH. An
			// exception from Abort is swallowed, and the process exits with code 1.
			StopBBCardReader();
			bBBCardReader = false;
			bTh_Run = false;
			timRefMy.Enabled = false;
			timSigStep.Enabled = false;
			if (CardTH != null)
			{
				try
				{
					CardTH.Abort();
				}
				catch (Exception ex)
				{
					_ = ex.Message;
				}
			}
			Environment.Exit(1);
		}

        /// <summary>
        /// Startet den Lesethread bzw. setzt das Stoppsignal, wenn er bereits läuft
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void ButStartReader_Click(object sender, EventArgs e)
		{
			bStartRun = true;
			// This works as a toggle. When a read is running, clearing bTh_Run and bStartRun lets
			// RunThread and the polling loops in Start_Reader end on their own, and the thread is
			// not joined.
			if (bTh_Run)
			{
				bTh_Run = false;
				bStartRun = false;
			}
			else
			{
				// A new start clears old messages and runs a fresh CardTH.
				TBDebugInfo.Text = "";
				TBUserInfo.Text = "";
				strListUser.Clear();
				strListDebug.Clear();
				timRefMy.Enabled = true;
				bTest = false;
				bTh_Run = true;
				CardTH = new Thread(RunThread);
				if (CardTH != null)
				{
					CardTH.Start();
				}
			}
			timRefMy.Enabled = true;
        }

        /// <summary>
        /// Testfunktion
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void ButTest_Click(object sender, EventArgs e)
		{
			// Converts a fixed four-byte value to a DateTime, back to bytes, and again to a
			// DateTime. The results are kept only in locals, and frmCardReader_Shown hides this
			// button.
			byte[] bufTemp = new byte[4];
			bufTemp[0] = 94;
			bufTemp[1] = 160;
			bufTemp[2] = 55;
			bufTemp[3] = 187;
			DateTime dtTest = default(DateTime);
			MakeDTByByte4(bufTemp, ref dtTest);
			byte[] bufTemp2 = new byte[4];
			MakeByte4ByDateTime(dtTest, ref bufTemp2);
			DateTime dtTest2 = default(DateTime);
			MakeDTByByte4(bufTemp2, ref dtTest2);
		}

        
        private void ButInfoClear_Click(object sender, EventArgs e)
		{
			// timRefMy rebuilds both boxes from the lists on every tick, so emptying the lists is
			// what keeps the boxes blank.
			strListUser.Clear();
			strListDebug.Clear();
			Thread.Sleep(200);
			TBDebugInfo.Text = "";
			TBUserInfo.Text = "";
		}

        /// <summary>
        /// Aktiviert die Auswahl der Kartengeneration
        /// </summary>
		public void SetRB()
		{
			// With SetRBOnlyGen1, the first generation is checked and the other two choices are
			// disabled. Otherwise those choices are enabled again. This runs on every timRefMy
			// tick.
			if (SetRBOnlyGen1)
			{
				RBGen1.Checked = true;
				RBGen2.Enabled = false;
				RBGen1_2.Enabled = false;
			}
			else
			{
				RBGen1_2.Enabled = true;
				RBGen2.Enabled = true;
				RBGen1_2.Enabled = true;
			}
        }
        /// <summary>
        /// Liest zu benutzende Parameter aus der Registrierung aus
        /// </summary>
        /// <returns></returns>
		private int ReadRegWithTacho()
		{
			int iError = 0;
			string key = "HKEY_LOCAL_MACHINE\\SOFTWARE\\GARTENIA\\Tachograph";
			string value = "ContainerPath";
            string _defaultPath = "C:\\GARTENIA\\Daten\\Container";
            try
            {
                // Registry.GetValue returns the default when the value is missing, but null when
                // the key is missing. ToString on null then throws, and the catch uses the default
                // path.
                sWorkPath = Registry.GetValue(key, value, _defaultPath).ToString();
            }
            catch (Exception)
            {
                sWorkPath = _defaultPath; 
                
            }
			sWorkPathReg = sWorkPath;
			// Always returns 0.
			return iError;
        }
        /// <summary>
        /// Hauptlogik auf Thread Mode
        /// </summary>
		public void RunThread()
		{
			int err = 0;
			// This method runs on CardTH.
			timRefMy.Enabled = true;
			oParent.strListDebug.Insert(0, "Thread Start");
			DTStart = DateTime.Now;
			DTEnde = DateTime.Now;
			// Progress is reset to 0 of 200.
			oParent.iSollWork = 200u;
			oParent.iIstWork = 0u;
			// The loop body ends with break, so Start_Reader runs at most once per thread. bTh_Run
			// only decides whether it runs at all.
			while (bTh_Run)
			{
				if (oParent == null)
				{
					break;
				}
				bTh_isRun = true;
				oParent.strListDebug.Insert(0, "Read Card");
				oParent.strListUser.Insert(0, "Containerverzeichnis ist: " + sWorkPath);
				err = oParent.Start_Reader();
				oParent.strListDebug.Insert(0, "Antw CardRead:" + err.ToString());
				break;
			}
			bTh_isRun = false;
			oParent.strListDebug.Insert(0, "Thread Ende");
			bStartRun = false;
			bTh_Run = false;
			DTEnde = DateTime.Now;
			// The duration is built as a DateTime from the tick difference, so 75.25 s prints as
			// '00.01.15,250'. Start_Reader resets DTStart once a card is found, so in that case
			// the time counts from there.
			DateTime dtDiff = new DateTime(DTEnde.Ticks - DTStart.Ticks);
			oParent.strListDebug.Insert(0, "Worktime:" + dtDiff.ToString("HH.mm.ss") + "," + dtDiff.Millisecond.ToString("000"));
			// Disconnects card and reader, then sets the bar to full.
			Stop_Reader();
			iIstWork = iSollWork;
        }
        /// <summary>
        /// Verschiebt eine Datei; das Zielverzeichnis wird bei Bedarf angelegt
        /// </summary>
        /// <param name="sQuelle"></param>
        /// <param name="sZiel"></param>
        /// <returns>1 wenn verschoben, sonst 0</returns>
        public int MyMove(string sQuelle, string sZiel)
		{
			int iRet = 0;
			// A missing source returns 0 and leaves the target untouched.
			if (File.Exists(sQuelle))
			{
				if (File.Exists(sZiel))
				{
					// An existing target is deleted first, then the target folder is created.
					File.Delete(sZiel);
				}
				MakeWorkDir(Path.GetDirectoryName(sZiel));
				bool bCopied = false;
				try
				{
					// The copy comes first and the source is deleted only after it succeeded. A
					// failed copy keeps the source and returns 0.
					File.Copy(sQuelle, sZiel, true);
					bCopied = true;
				}
				catch (Exception ex)
				{
					_ = ex.Message;
				}
				if (bCopied)
				{
					if (File.Exists(sQuelle))
					{
						File.Delete(sQuelle);
					}
					iRet = 1;
				}
			}
			return iRet;
		}
        /// <summary>
        /// Hilfsroutine Speicher Pointer
        /// </summary>
        /// <param name="byteBuffer"></param>
        /// <param name="iWert"></param>
        /// <param name="iLen"></param>
        public void MemSetBuffer(ref byte[] byteBuffer, int iWert, int iLen)
		{
			// Fills the first iLen entries with the low byte of iWert. An exception on any write,
			// such as iLen beyond the array end, just ends the fill.
			for (int i = 0; i < iLen; i++)
			{
				try
				{
					byteBuffer[i] = (byte)iWert;
				}
				catch
				{
					break;
				}
            }
        }
        /// <summary>
        /// Hilfsroutine Speicher Pointer
        /// </summary>
        /// <param name="charBuffer"></param>
        /// <param name="iWert"></param>
        /// <param name="iLen"></param>
        public void MemSetBuffer(ref char[] charBuffer, int iWert, int iLen)
		{
			// The cast to char keeps the low 16 bits of iWert. A write past the array end ends the
			// fill.
			for (int i = 0; i < iLen; i++)
			{
				try
				{
					charBuffer[i] = (char)iWert;
				}
				catch
				{
					break;
				}
            }
        }
        /// <summary>
        /// Hilfsroutine Speicher Pointer
        /// </summary>
        /// <param name="pBuffer"></param>
        /// <param name="iMax"></param>
        /// <param name="InStr"></param>
        public void MemSetString(ref byte[] pBuffer, int iMax, string InStr)
		{
			// Zeroes the first iMax bytes, then copies at most iMax characters, each cut to its
			// low byte. For example, 'AB' with iMax 4 gives 'A', 'B', 0, 0.
			MemSetBuffer(ref pBuffer, 0, iMax);
			for (int i = 0; i < InStr.Length; i++)
			{
				if (i >= iMax)
				{
					return;
				}
				// This copy has no exception guard, so a string longer than the buffer needs iMax
				// to be at most the buffer length.
				pBuffer[i] = (byte)InStr[i];
			}
        }
        /// <summary>
        /// Hilfsroutine Speicher Pointer
        /// </summary>
        /// <param name="pBuffer"></param>
        /// <param name="iMax"></param>
        /// <param name="InStr"></param>
        public void MemSetString(ref char[] pBuffer, int iMax, string InStr)
		{
			MemSetBuffer(ref pBuffer, 0, iMax);
			for (int i = 0; i < InStr.Length; i++)
			{
				if (i >= iMax)
				{
					return;
				}
				pBuffer[i] = InStr[i];
			}
		}

        /// <summary>
        /// define HMemSetZero ZeroMemory
        /// </summary>
        /// <param name="pBuffer"></param>
        /// <param name="nBuffer"></param>
		public void ZeroMemory(ref byte[] pBuffer, long nBuffer)
		{
			// There is no bounds guard here, so nBuffer must not exceed the array length.
			for (int i = 0; i < nBuffer; i++)
			{
				pBuffer[i] = 0;
			}
        }
        /// <summary>
        /// hängt die Daten als Hex-Zeile mit vorangestellter Adresse an die Logdatei an
        /// </summary>
        /// <param name="sADR"></param>
        /// <param name="bytelist"></param>
        /// <param name="iBSize"></param>
        /// <returns></returns>
        private int MakeSigLog(string sADR, byte[] bytelist, int iBSize)
		{
			int ret = 0;
			// The log lies in sWorkPath, so that folder must exist.
			string filename = sWorkPath + "\\CReader_TempData.log";
			// Line layout: four address characters, a separator byte, two uppercase hex digits per
			// data byte, then CR LF. For iBSize 3 this is 3*2+7 = 13 bytes: positions 0-3 are the
			// address, 4 the separator, 5-10 the hex digits and 11-12 the line end.
			int i = iBSize * 2 + 7;
			byte[] bout = new byte[i];
			MemSetBuffer(ref bout, 0, i);
			string ss = "";
			// sADR needs at least four characters, and only their low bytes are written.
			bout[0] = (byte)sADR[0];
			bout[1] = (byte)sADR[1];
			bout[2] = (byte)sADR[2];
			bout[3] = (byte)sADR[3];
			bout[4] = 58;
			for (int a = 0; a < iBSize; a++)
			{
				ss = bytelist[a].ToString("X2");
				bout[a * 2 + 5] = (byte)ss[0];
				bout[a * 2 + 6] = (byte)ss[1];
			}
			bout[i - 2] = 13;
			bout[i - 1] = 10;
			// FileMode.Append creates the file if needed and writes at its end. The bytes are
			// written one by one, then flushed and closed.
			FileStream fs = File.Open(filename, FileMode.Append);
			if (fs != null)
			{
				for (int a = 0; a < i; a++)
				{
					fs.WriteByte(bout[a]);
				}
				fs.Flush();
				fs.Close();
			}
			return ret;
		}
        /// <summary>
        /// Prüft ob Verzeichnis vohanden wenn nicht wird er angelegt
        /// </summary>
        /// <param name="sWork_Dir"></param>
        public void MakeWorkDir(string sWork_Dir)
		{
			string[] arrDir = null;
			int l = -1;
			// Only paths containing ':\' are handled. Anything else returns without creating a
			// folder.
			l = sWork_Dir.IndexOf(":\\");
			if (l < 0)
			{
				return;
			}
			// Example 'C:\A\B\': the prefix is 'C:\' and the rest 'A\B\' splits into 'A', 'B' and
			// ''. The loop then checks 'C:\A', 'C:\A\B' and 'C:\A\B\', creating each missing level
			// in that order.
			string sTmp2 = sWork_Dir.Substring(l + 2, sWork_Dir.Length - l - 2);
			string sFW = sWork_Dir.Substring(0, l + 2);
			arrDir = sTmp2.Split('\\');
			string sPath = sFW;
			int a = 0;
			for (; a < arrDir.Length; a++)
			{
				if (a > 0)
				{
					sPath = sPath + "\\" + arrDir[a];
				}
				else
				{
					sPath += arrDir[a];
				}
				if (!Directory.Exists(sPath))
				{
					Directory.CreateDirectory(sPath);
				}
			}
		}
        /// <summary>
        /// Erstellt einen 5Byte Informationsheader für die Encodierte Ausgabe der Container im  Format 2Byte =ID 1Byte=Signatur 2Byte=Länge
        /// </summary>
        /// <param name="buf"></param>
        /// <param name="index"></param>
        /// <param name="id"></param>
        /// <param name="size"></param>
        /// <param name="sig"></param>
        private void Header(ref byte[] buf, ref ulong index, long id, long size, int sig)
		{
			// Writes 5 bytes at index and advances index by 5: id high byte, id low byte, sig,
			// size high byte, size low byte. Only the low 16 bits of id and size are kept, so id
			// 0x0501 with size 300 gives 05 01 sig 01 2C. The buffer needs 5 free bytes from index
			// on.
			ulong i = index;
			buf[i] = (byte)((id & 0xFF00) / 256L);
			i++;
			buf[i] = (byte)(id & 0xFF);
			i++;
			buf[i] = (byte)sig;
			i++;
			buf[i] = (byte)((size & 0xFF00) / 256L);
			i++;
			buf[i] = (byte)(size & 0xFF);
			i++;
			index = i;
		}

        /// <summary>
        /// definiert memcopy so wie in der Orginalanwendung
        /// </summary>
        /// <param name="pBufferOut"></param>
        /// <param name="nStartIndexOut"></param>
        /// <param name="pBufferIn"></param>
        /// <param name="nStartIndexIn"></param>
        /// <param name="nLength"></param>
        /// <returns></returns>
		private int memcpy(ref byte[] pBufferOut, int nStartIndexOut, byte[] pBufferIn, int nStartIndexIn, int nLength)
		{
			int iRet = 0;
			// Copies nLength bytes without bounds checks and returns nLength, or 0 for a zero or
			// negative length.
			for (iRet = 0; iRet < nLength; iRet++)
			{
				pBufferOut[iRet + nStartIndexOut] = pBufferIn[iRet + nStartIndexIn];
			}
			return iRet;
        }
        /// <summary>
        /// Kopiert den Puffer in einen neuen Puffer, es findet keine Verschlüsselung statt
        /// </summary>
        /// <param name="pBuffer"></param>
        /// <param name="nBuffer"></param>
        /// <param name="b"></param>
        /// <returns></returns>
        private byte[] Crypte(ref byte[] pBuffer, ref long nBuffer, bool b)
		{
			// The result has exactly nBuffer bytes, so pBuffer must hold at least that many.
			// nBuffer itself is not changed.
			byte[] ret = new byte[nBuffer];
            // definiert 2. Buffer und clear Ihn mit nBuffer (Länge der zu verschlüsselnden Datei)
			ZeroMemory(ref ret, nBuffer);
          // Für die Länge der Pufferdatei wird jedes Byte in den Buffer X1 geschrieben
            for (int i = 0; i < nBuffer; i++)
			{
				ret[i] = pBuffer[i];
			}
			return ret;
        }
        /// <summary>
        /// Beendet Kartenkomunikation so wie den Kartenleser am ADR USB-Port
        /// </summary>
        /// <returns></returns>
        public int Stop_Reader()
		{
			int iRet = 0;
			// Returns -1 when the reader object was never created.
			if (PCSReader == null)
			{
				iRet = -1;
				return iRet;
			}
			// The card is disconnected before the reader. Each flag is cleared even if its
			// disconnect throws, so a second call only returns 1.
			if (bReaderActivateCard)
			{
				try
				{
					PCSReader.SCard.Disconnect();
				}
				catch (Exception ex)
				{
					_ = ex.Message;
				}
				bReaderActivateCard = false;
			}
			if (bReaderConnect)
			{
				try
				{
					PCSReader.Disconnect();
				}
				catch (Exception ex2)
				{
					_ = ex2.Message;
				}
				bReaderConnect = false;
			}
			iRet = 1;
			return iRet;
        }
        /// <summary>
        /// Startet Kartenkominikantion mit dem BB-Car Reader
        /// </summary>
        /// <param name="bReadCard"></param>
        /// <returns></returns>
        public int Start_Reader(bool bReadCard = true)
		{
			int iRet = 0;
			timRefMy.Enabled = true;
			string sParam = "";
			string sReaderName = "";
			string sITmp = "";
			string sCardReader = "";
			string sToolPath = "";
			string sListFile = "";
            // The helper tool must lie next to the executable. Without it, the search ends with 0
            // and a message.
            sToolPath = sAppPath + "\\CardReaderTool.exe";
            // Hilfsprogramm ermittelt die angeschlossenen Kartenleser und ob eine Karte steckt
            if (!File.Exists(sToolPath))
			{
				bStartRun = false;
				strListUser.Insert(0, "CardReaderTool not found!");
				strListDebug.Insert(0, "CardReaderTool not found!");
				KillByBBCardReader();
				return iRet;
			}
			// GetTempFileName creates an empty file. Only its folder is needed, so the file is
			// deleted again.
			sParam = Path.GetTempFileName();
			string sTempDir = Path.GetDirectoryName(sParam);
			File.Delete(sParam);
			FileStream fs = null;
			strListUser.Insert(0, "Suche Kartenleser und Karte.");
			strListDebug.Insert(0, "Suche Kartenleser und Karte.");
			// Polling loop: each pass deletes the old list, runs the tool with the list path as
			// argument, waits for it to exit, pauses 500 ms and evaluates the list. A pass that
			// finds no error but no usable card starts another pass, so the search repeats until a
			// card appears or bStartRun is cleared.
			while (bStartRun)
			{
				sListFile = sTempDir + "\\Out_CRC.lis";
				if (File.Exists(sListFile))
				{
					File.Delete(sListFile);
				}
				Process pTool = null;
				ProcessStartInfo sInfo = new ProcessStartInfo();
				sInfo.FileName = sToolPath;
				sInfo.Arguments = " \"" + sListFile + "\"";
				pTool = Process.Start(sInfo);
				if (pTool != null)
				{
					pTool.WaitForExit();
					Thread.Sleep(500);
				}
				else
				{
					bStartRun = false;
					strListUser.Insert(0, "CardReaderTool not started!");
					strListDebug.Insert(0, "CardReaderTool not started!");
					KillByBBCardReader();
					return iRet;
				}
				sParam = "Tool ist Return";
				bool bListRead = false;
				bool bExit = false;
				int j = 0;
				int l = 0;
				sCardReader = "";
				// Every path through this inner loop ends in break, so it runs at most once. It
				// only serves as a block that can be left early.
				while (bStartRun)
				{
					if (!File.Exists(sListFile))
					{
						break;
					}
					sITmp = "";
					byte[] b = new byte[1024];
					int a = 0;
					for (a = 0; a < 1024; a++)
					{
						b[a] = 0;
					}
					// Reads up to 1024 bytes, and each byte becomes one char.
					fs = File.OpenRead(sListFile);
					int tl = fs.Read(b, 0, 1024);
					if (fs != null)
					{
						fs.Close();
						fs = null;
					}
					for (a = 0; a < tl; a++)
					{
						sITmp = sITmp + (char)b[a];
					}
					if (sITmp.Length <= 0)
					{
						break;
					}
					sParam = "Tool Read IO";
					if (File.Exists(sListFile))
					{
						File.Delete(sListFile);
					}
					// Expected content: reader names separated by ';', then '|', then one
					// ';'-separated card entry per reader.
					string[] arrParts = sITmp.Split('|');
					if (arrParts.Length < 2)
					{
						break;
					}
					bListRead = true;
					j = 0;
					string[] arrReaders = arrParts[0].Split(';');
					j = arrReaders.Length;
					if (j <= 0)
					{
						break;
					}
					sReaderName = arrReaders[0];
					if (sReaderName.Length <= 0)
					{
						j = 0;
						break;
					}
					l = 0;
					string[] arrCards = arrParts[1].Split(';');
					l = arrCards.Length;
					if (l <= 0)
					{
						break;
					}
					// An empty first card entry sets l to 0. The pass then ends without an error
					// message, and the tool is run again.
					sParam = arrCards[0];
					if (sParam.Length <= 0)
					{
						l = 0;
						break;
					}
					if (!bStartRun)
					{
						break;
					}
					sReaderName = "";
					// Reader and card counts must match, otherwise this is reported as a parameter
					// error.
					if (l != j)
					{
						bExit = true;
						break;
					}
					int i = 0;
					for (; i < j; i++)
					{
						sReaderName = arrReaders[i];
						// Picks the first reader whose name contains one of these substrings and
						// whose card entry is not '0'.
						if (sReaderName.IndexOf("OMNIKEY") >= 0 || sReaderName.IndexOf("Cherry SmartBoard") >= 0 || sReaderName.IndexOf("XX44") >= 0 || sReaderName.IndexOf("MeinReader") >= 0)
						{
							if (arrCards[i] != "0")
							{
								sCardReader = sReaderName;
								break;
							}
						}
					}
					break;
				}
				if (fs != null)
				{
					fs.Close();
					fs = null;
				}
				if (File.Exists(sListFile))
				{
					File.Delete(sListFile);
				}
				string sError = "";
				// The checks run in this order, so a later message replaces an earlier one. If the
				// tool wrote no list, bListRead is false but j is still 0, so the user sees 'No
				// Cardreader found!'.
				if (!bListRead)
				{
					sError = "CardReaderTool not read file!";
				}
				if (bExit)
				{
					sError = "CardReaderTool Parameter Fehler!";
				}
				if (j <= 0)
				{
					sError = "No Cardreader found!";
				}
				if (sError.Length > 0)
				{
					strListUser.Insert(0, sError);
					strListDebug.Insert(0, sError);
					bStartRun = false;
					KillByBBCardReader();
					return iRet;
				}
				if (sCardReader.Length > 0)
				{
					break;
				}
			}
			// This point is reached with an empty name only when bStartRun was cleared during the
			// search. The method then returns 0.
			if (sCardReader.Length <= 0)
			{
				bStartRun = false;
				KillByBBCardReader();
				return iRet;
			}
			sITmp = "Karte gefunden an " + sCardReader;
			strListUser.Insert(0, sITmp);
			strListDebug.Insert(0, sITmp);
			sParam = "";
			string[] arrReaderList = WSCard.ListReaders();
			sReader = "";
			strListDebug.Insert(0, "Init Reader");
			if (arrReaderList.Length <= 0)
			{
				strListUser.Insert(0, "Kein Kartenleser gefunden!");
				strListDebug.Insert(0, "Reader not Found");
				KillByBBCardReader();
				return -1;
			}
			// Progress step 2 of iSollWork.
			iIstWork = 2u;
			bReaderActivateCard = false;

			Thread.Sleep(200);
			StartBBCardReader();
			// Every reader name equal to the tool's choice is tried. A failed connect or
			// activation undoes both connections and moves on to the next name, and the first
			// success ends the loop.
			for (int i = 0; i < WSCard.ReaderNames.Length; i++)
			{
				sITmp = WSCard.ReaderNames[i];
				if (sITmp == sCardReader)
				{
					strListDebug.Insert(0, "Reader:" + sITmp);
					strListUser.Insert(0, "Reader:" + sITmp);
					try
					{
                        // Hat eine Fahrerkarte gefunden
                        PCSReader.Connect(sCardReader, SCARD_SCOPE.System);
						bReaderConnect = true;

						// The card is opened in exclusive mode, so other programs cannot share it
						// while it is held.
						PCSReader.ActivateCard(SCARD_SHARE_MODE.Exclusive, SCARD_PROTOCOL.Tx);

						strListDebug.Insert(0, "Reader: " + sITmp + " Card found");
						strListUser.Insert(0, "Reader: " + sITmp + " Card found");
						sReader = sCardReader;

						bReaderActivateCard = true;

					}
					catch (Exception ex)
					{
						sITmp = ex.Message;
						try
						{
							PCSReader.SCard.Disconnect();
							PCSReader.Disconnect();
						}
						catch (Exception ex2)
						{
							sITmp = ex2.Message;
						}
						continue;
					}
					break;
				}
			}
			// An empty sReader means no connection succeeded, and the method then returns 0
			// without reading.
			if (sReader.Length > 0)
			{
				if (sReader.IndexOf("Cannot find a smart card reader") >= 0)
				{
					strListUser.Insert(0, "Kein Kartenleser gefunden");
					strListDebug.Insert(0, "Cannot find a smart card reader");
					iRet = -2;
				}
				else
				{
					strListDebug.Insert(0, "Card found on Reader an " + sCardReader);

                    DTStart = DateTime.Now;
					// DTStart is restarted before reading. Read_Master's result becomes the return
					// value, and a negative result also calls KillByBBCardReader.
					if (bReadCard)
                    {
						iRet = Read_Master();

						if (iRet < 0)
						{
							KillByBBCardReader();
						}
					}
				}
			}
			// Progress step 3, set on every path that gets past the reader list.
			iIstWork = 3u;
			return iRet;
		}

        /// <summary>
        /// Selektiert die Datei 0002 auf der Karte, um die Kartenkommunikation zu prüfen
        /// </summary>
        /// <param name="sMeldung"></param>
        /// <returns></returns>
        public int TrySetFile(ref string sMeldung)
        {
            int ret = 0;
            string ss = "0002";
            sMeldung = "Card NOT Found";
            sMeldung = "";
            // Builds a 7-byte command: five fixed header bytes followed by the file id as two
            // big-endian bytes. '0002' parsed as hex is 2, which gives 0x00 and 0x02.
            byte[] buffer = new byte[100];
            MemSetBuffer(ref buffer, 0, 100);
            byte[] buffer2 = new byte[100];
            MemSetBuffer(ref buffer2, 0, 100);
            buffer[0] = 0;
            buffer[1] = 164;
            buffer[2] = 2;
            buffer[3] = 12;
            buffer[4] = 2;
            int i = int.Parse(ss.Replace(" ", ""), global::System.Globalization.NumberStyles.HexNumber);
            buffer[5] = (byte)(i / 256);
            buffer[6] = (byte)(i % 256);
            // The size of the response buffer is passed to Transmit by ref.
            int ir = 100;
            try
            {
                // A result of 1 means only that Transmit did not throw, and the response in
                // buffer2 is not examined. Any exception gives -1, with its message in sMeldung.
                PCSReader.SCard.Transmit(buffer, 7, buffer2, ref ir);
                ret = 1;
                sMeldung = "Card Found";
                return ret;
            }
            catch (Exception ex)
            {
                ret = -1;
                sMeldung = ex.Message;
                return ret;
            }
        }
	}
}
