/*
 * Reads a second-generation driver card through the reader and gathers its files for a .ddd
 * download. Read_DriverCard2G restarts the reader, sends one activation command through
 * ExeCommand, then walks eighteen fixed stages. Each stage selects a file with SetFile, reads it
 * with ReadDriverFile for a set length and, on success, calls MakeSignatur with a fresh signature
 * buffer. Two stages also decode data for the user lists: the holder's names and the last download
 * time. Progress is reported through the shared iIstWork counter against iSollWork while the
 * timRefMy and timSigStep timers run, and the run ends with WriteDriverFile and the sDDDFile path
 * built from the holder names.
 */
using System;
using System.IO;
using System.Windows.Forms;
using System.Management;

using GARTENIA;



namespace GARTENIA
{
    public partial class frmCardReader : Form
    {
        /// <summary>
        /// Returns the iReadRes value left by the last SetFile call that ran, or 0 when the reader
        /// does not start or activation fails, because iReadRes is only set to 100 inside the
        /// stages. A failed select or read skips only that stage, and later stages still run in the
        /// same fixed order. Only an activation failure jumps straight to wr_end.
        /// </summary>
        public int Read_DriverCard2G()
        {
			int iCardRes = 0;
			String sFile = "00 00";
			String sLogStr = "";
			String sStr = "";
			int iReadRes = 0;
			byte[] buffer = new byte[512];
			int bufferSize = 0;
			int iLen = 25;
			byte[] sigArray = new byte[300];
			MemSetBuffer(ref sigArray, 0, 300);
			int iSigSize = 300;

			// iIstWork is the progress value and iSollWork its end value. The stages raise
			// iIstWork step by step up to 559, and the exit sets it to iSollWork, 560.
			iIstWork = 0; iSollWork = 560;
			timRefMy.Enabled = true;

			sLogStr = "";

			// When the card is flagged active, the reader is stopped before it is started again.
			// The stop result is not checked.
			if (bReaderActivateCard)
			{
				iCardRes = Stop_Reader();
			};

			iCardRes = Start_Reader(false);
			// bReaderActivateCard is checked again after Start_Reader, so the stages run only when
			// the start returned zero or more and the flag is set at that point.
			if (iCardRes >= 0 && bReaderActivateCard)
			{
				sLogStr = "";
				sLogStr += "Card 2G \r\n";
				// Both log lists take new lines at index 0, so the newest message comes first.
				strListDebug.Insert(0, sLogStr);
				strListUser.Insert(0, sLogStr);
				iIstWork = 1;

				// Activate Stage 1
				{
					MemSetBuffer(ref buffer, 0, 512);
					// The command is built byte by byte. The first four bytes follow the ISO
					// 7816-4 command header layout, byte 4 gives the data length 6, and bytes 5 to
					// 10 hold that data.
					buffer[0] = 0x00;
					buffer[1] = 0xA4;
					buffer[2] = 4;
					buffer[3] = 0x0C;
					buffer[4] = 6;
					buffer[5] = 0xFF;
					buffer[6] = 0x53;
					buffer[7] = 0x4D;
					buffer[8] = 0x52;
					buffer[9] = 0x44;
					buffer[10] = 0x54;
					buffer[11] = 0;
					// bufferSize counts indexes 0 to 10, eleven bytes, so the zero at index 11
					// lies outside the given size.
					bufferSize = 11;
					sFile = "";
					sStr = "";

					iCardRes = ExeCommand(buffer, bufferSize, ref sFile, ref sStr);
					sStr = "";

					iIstWork = 11;
					// A negative ExeCommand result aborts the whole read through wr_end and skips
					// every stage, but the file name is still built.
					if (iCardRes >= 0)
					{
						strListDebug.Insert(0, "Tacho Autetificierung IO");
					}
					else
					{
						strListDebug.Insert(0, "Tacho Autetificierung Not IO");
						goto wr_end;
					};
				};

				iIstWork = 2;

                // Load Stage 1
                String sName = "", sFile1 = "";
				{// "0501"
					// Each stage resets iReadRes to 100 and resets sFile and sStr before SetFile,
					// because all three are ref arguments that the previous stage may have
					// changed. sName labels the log lines, sFile1 is the file code given to
					// SetFile, and sFile is shown after H: in the log.
					iReadRes = 100; sFile = "00 00"; sStr = "";
					sName = "2G_Application_Identification";
					sFile1 = "0501";
					iCardRes = SetFile(sFile1, ref iReadRes, ref sFile, ref sStr);
					// Only a positive SetFile result counts as a select. Zero and negative results
					// both log as not selected and skip the read.
					if (iCardRes > 0)
					{
						strListDebug.Insert(0, "Sel IO " + sName + " C:" + sFile1 + " H:" + sFile);
					}
					else
					{
						strListDebug.Insert(0, "Sel NOT IO " + sName + " C:" + sFile1 + " H:" + sFile);
					};
					if (iCardRes > 0)
					{
						// iLen is the length handed to ReadDriverFile, and each stage sets its own
						// value before reading.
						iLen = 17; iCardRes = ReadDriverFile(sName, sFile1, iLen, ref sStr);
						iIstWork = 7;
						// MakeSignatur takes the signature buffer and size by ref, so both are
						// zeroed and reset to 300 before every signature.
						MemSetBuffer(ref sigArray, 0, 300); iSigSize = 300;
						if (iCardRes > 0)
						{
							// iSetMax is set to the progress value this stage ends at, here 12,
							// matching the iIstWork set after it. timSigStep is enabled only while
							// MakeSignatur works.
							iSetMax = 12; timSigStep.Enabled = true; iCardRes = MakeSignatur(sName, sFile1, ref sigArray, ref iSigSize, ref sFile); timSigStep.Enabled = false;
						}
						iIstWork = 12;
					};
				};

				// Load Stage 2
				{// "C100"
					iReadRes = 100; sFile = "00 00"; sStr = "";
					sName = "2G_CardMA_Certificate";
					sFile1 = "C100";
					iCardRes = SetFile(sFile1, ref iReadRes, ref sFile, ref sStr);
					iIstWork = 15;
					if (iCardRes > 0)
					{
						strListDebug.Insert(0, "Sel IO " + sName + " C:" + sFile1 + " H:" + sFile);
					}
					else
					{
						strListDebug.Insert(0, "Sel NOT IO " + sName + " C:" + sFile1 + " H:" + sFile);
					};
					if (iCardRes > 0)
					{
						iLen = 341; iCardRes = ReadDriverFile(sName, sFile1, iLen, ref sStr);
						iIstWork = 17;
						MemSetBuffer(ref sigArray, 0, 300); iSigSize = 300;
						if (iCardRes > 0)
						{
							iSetMax = 22; timSigStep.Enabled = true; iCardRes = MakeSignatur(sName, sFile1, ref sigArray, ref iSigSize, ref sFile); timSigStep.Enabled = false;
						}
						iIstWork = 22;
					};
				};

				// Load Stage 3
				{// "C101"
					iReadRes = 100; sFile = "00 00"; sStr = "";
					sName = "2G_CardSignCertificate";
					sFile1 = "C101";
					iCardRes = SetFile(sFile1, ref iReadRes, ref sFile, ref sStr);
					iIstWork = 25;
					if (iCardRes > 0)
					{
						strListDebug.Insert(0, "Sel IO " + sName + " C:" + sFile1 + " H:" + sFile);
					}
					else
					{
						strListDebug.Insert(0, "Sel NOT IO " + sName + " C:" + sFile1 + " H:" + sFile);
					};
					if (iCardRes > 0)
					{
						iLen = 341; iCardRes = ReadDriverFile(sName, sFile1, iLen, ref sStr);
						iIstWork = 27;
						MemSetBuffer(ref sigArray, 0, 300); iSigSize = 300;

						if (iCardRes > 0)
						{
							iSetMax = 32; timSigStep.Enabled = true; iCardRes = MakeSignatur(sName, sFile1, ref sigArray, ref iSigSize, ref sFile); timSigStep.Enabled = false;
						}
						iIstWork = 32;
					};
				};

				// Load Stage 4
				{// "C108"
					iReadRes = 100; sFile = "00 00"; sStr = "";
					sName = "2G_CA_Certificate";
					sFile1 = "C108";
					iCardRes = SetFile(sFile1, ref iReadRes, ref sFile, ref sStr);
					iIstWork = 34;
					if (iCardRes > 0)
					{
						strListDebug.Insert(0, "Sel IO " + sName + " C:" + sFile1 + " H:" + sFile);
					}
					else
					{
						strListDebug.Insert(0, "Sel NOT IO " + sName + " C:" + sFile1 + " H:" + sFile);
					};
					if (iCardRes > 0)
					{
						iLen = 341; iCardRes = ReadDriverFile(sName, sFile1, iLen, ref sStr);
						iIstWork = 37;
						MemSetBuffer(ref sigArray, 0, 300); iSigSize = 300;

						if (iCardRes > 0)
						{
							iSetMax = 42; timSigStep.Enabled = true; iCardRes = MakeSignatur(sName, sFile1, ref sigArray, ref iSigSize, ref sFile); timSigStep.Enabled = false;
						}

						iIstWork = 42;
					};
				};

				// Load Stage 5
				{// "C109"
					iReadRes = 100; sFile = "00 00"; sStr = "";
					sName = "2G_Link_Certificate";
					sFile1 = "C109";
					iCardRes = SetFile(sFile1, ref iReadRes, ref sFile, ref sStr);
					iIstWork = 44;
					if (iCardRes > 0)
					{
						strListDebug.Insert(0, "Sel IO " + sName + " C:" + sFile1 + " H:" + sFile);
					}
					else
					{
						strListDebug.Insert(0, "Sel NOT IO " + sName + " C:" + sFile1 + " H:" + sFile);
					};
					if (iCardRes > 0)
					{
						iLen = 341; iCardRes = ReadDriverFile(sName, sFile1, iLen, ref sStr);
						iIstWork = 47;
						MemSetBuffer(ref sigArray, 0, 300); iSigSize = 300;

						if (iCardRes > 0)
						{
							iSetMax = 52; timSigStep.Enabled = true; iCardRes = MakeSignatur(sName, sFile1, ref sigArray, ref iSigSize, ref sFile); timSigStep.Enabled = false;
						}
						iIstWork = 52;
					};
				};

				// Load Stage 6
				{// "0520"
					iReadRes = 100; sFile = "00 00"; sStr = "";
					sName = "2G_Identification";
					sFile1 = "0520";
					iCardRes = SetFile(sFile1, ref iReadRes, ref sFile, ref sStr);
					iIstWork = 55;
					if (iCardRes > 0)
					{
						strListDebug.Insert(0, "Sel IO " + sName + " C:" + sFile1 + " H:" + sFile);
					}
					else
					{
						strListDebug.Insert(0, "Sel NOT IO " + sName + " C:" + sFile1 + " H:" + sFile);
					};
					if (iCardRes > 0)
					{
						iLen = 143; iCardRes = ReadDriverFile(sName, sFile1, iLen, ref sStr);
						iIstWork = 62;
						MemSetBuffer(ref sigArray, 0, 300); iSigSize = 300;

						if (iCardRes > 0)
						{
							// The last CardDataList entry is taken as the data ReadDriverFile has
							// just read.
							stCardMemory stDriverCard = CardDataList[CardDataList.Count - 1];
							sStr = "";
							sHolderFirstName = "";
							sHolderFirstName = "";
							// Bytes 66 to 100 form the 35-character surname field, with one char
							// per byte. For example, bytes spelling ABC followed by 32 spaces trim
							// to ABC.
							for (int i = 66; i < 66 + 35; i++) // Surname
							{
								sStr += (char)stDriverCard.pByteBuffer[i];
							}
							// TrimStart and TrimEnd remove only leading and trailing whitespace,
							// so non-whitespace padding such as zero bytes stays in the name.
							sHolderSurName = sStr.TrimStart().TrimEnd();

							sStr = "";
							// The first name is the 35 bytes from 102 to 136. Byte 101 lies
							// between the two fields and is not read.
							for (int i = 102; i < 102 + 35; i++) // First name
							{
								sStr += (char)stDriverCard.pByteBuffer[i];
							}
							sHolderFirstName = sStr.TrimStart().TrimEnd();

							// The name goes to both lists before the signature, so it is logged
							// even if MakeSignatur then fails.
							strListUser.Insert(0, "Drivercard Nutzer:" + sHolderFirstName + " " + sHolderSurName);
							strListDebug.Insert(0, "Drivercard Nutzer:" + sHolderFirstName + " " + sHolderSurName);
							iSetMax = 67; timSigStep.Enabled = true; iCardRes = MakeSignatur(sName, sFile1, ref sigArray, ref iSigSize, ref sFile); timSigStep.Enabled = false;
						}
						iIstWork = 67;
					};
				};

				// Load Stage 7
				{// "050E"
					iReadRes = 100; sFile = "00 00"; sStr = "";
					sName = "2G_Card_Download";
					sFile1 = "050E";
					iCardRes = SetFile(sFile1, ref iReadRes, ref sFile, ref sStr);
					iIstWork = 69;
					if (iCardRes > 0)
					{
						strListDebug.Insert(0, "Sel IO " + sName + " C:" + sFile1 + " H:" + sFile);
					}
					else
					{
						strListDebug.Insert(0, "Sel NOT IO " + sName + " C:" + sFile1 + " H:" + sFile);
					};
					if (iCardRes > 0)
					{
						iLen = 4; iCardRes = ReadDriverFile(sName, sFile1, iLen, ref sStr);
						iIstWork = 69;
						MemSetBuffer(ref sigArray, 0, 300); iSigSize = 300;

						if (iCardRes > 0)
						{
							// dtByte2k is passed by ref to MakeDTByByte4 together with the file's
							// byte buffer. The result is shown as year.month.day with a 24-hour
							// clock.
							DateTime dtByte2k = new DateTime(2000, 1, 1, 0, 0, 0, 0);
							stCardMemory stDriverCard = CardDataList[CardDataList.Count - 1];
							Byte[] pByte = stDriverCard.pByteBuffer;
							MakeDTByByte4(pByte, ref dtByte2k);
							sStr = "Last Download: " + dtByte2k.ToString("yyyy.MM.dd HH:mm:ss");

							strListDebug.Insert(0, sStr);
							strListUser.Insert(0, sStr);
							// Here iSetMax equals the iIstWork value already reached, 69, so this
							// stage adds no progress span.
							iSetMax = 69; timSigStep.Enabled = true; iCardRes = MakeSignatur(sName, sFile1, ref sigArray, ref iSigSize, ref sFile); timSigStep.Enabled = false;
						}

						iIstWork = 69;
					};
				};

				// Load Stage 8
				{// "0521"
					iReadRes = 100; sFile = "00 00"; sStr = "";
					sName = "2G_Driving_Licence_Info";
					sFile1 = "0521";
					iCardRes = SetFile(sFile1, ref iReadRes, ref sFile, ref sStr);
					iIstWork = 71;
					if (iCardRes > 0)
					{
						strListDebug.Insert(0, "Sel IO " + sName + " C:" + sFile1 + " H:" + sFile);
					}
					else
					{
						strListDebug.Insert(0, "Sel NOT IO " + sName + " C:" + sFile1 + " H:" + sFile);
					};
					if (iCardRes > 0)
					{
						iLen = 53; iCardRes = ReadDriverFile(sName, sFile1, iLen, ref sStr);
						iIstWork = 74;
						MemSetBuffer(ref sigArray, 0, 300); iSigSize = 300;

						if (iCardRes > 0)
						{
							iSetMax = 79; timSigStep.Enabled = true; iCardRes = MakeSignatur(sName, sFile1, ref sigArray, ref iSigSize, ref sFile); timSigStep.Enabled = false;
						}
						iIstWork = 79;
					};
				};

				// Load Stage 9
				{// "0502"
					iReadRes = 100; sFile = "00 00"; sStr = "";
					sName = "2G_Events_Data";
					sFile1 = "0502";
					iCardRes = SetFile(sFile1, ref iReadRes, ref sFile, ref sStr);
					iIstWork = 81;
					if (iCardRes > 0)
					{
						strListDebug.Insert(0, "Sel IO " + sName + " C:" + sFile1 + " H:" + sFile);
					}
					else
					{
						strListDebug.Insert(0, "Sel NOT IO " + sName + " C:" + sFile1 + " H:" + sFile);
					};
					if (iCardRes > 0)
					{
						// Larger files get wider progress ranges: iIstWork jumps to 99 after this
						// read, and the signature runs toward 119.
						iLen = 3168; iCardRes = ReadDriverFile(sName, sFile1, iLen, ref sStr);
						iIstWork = 99;
						MemSetBuffer(ref sigArray, 0, 300); iSigSize = 300;

						if (iCardRes > 0)
						{
							iSetMax = 119; timSigStep.Enabled = true; iCardRes = MakeSignatur(sName, sFile1, ref sigArray, ref iSigSize, ref sFile); timSigStep.Enabled = false;
						}
						iIstWork = 119;
					};
				};

				// Load Stage 10
				{// "0503"
					iReadRes = 100; sFile = "00 00"; sStr = "";
					sName = "2G_Faults_Data";
					sFile1 = "0503";
					iCardRes = SetFile(sFile1, ref iReadRes, ref sFile, ref sStr);
					iIstWork = 121;
					if (iCardRes > 0)
					{
						strListDebug.Insert(0, "Sel IO " + sName + " C:" + sFile1 + " H:" + sFile);
					}
					else
					{
						strListDebug.Insert(0, "Sel NOT IO " + sName + " C:" + sFile1 + " H:" + sFile);
					};

					if (iCardRes > 0)
					{
						iLen = 1152; iCardRes = ReadDriverFile(sName, sFile1, iLen, ref sStr);

						iIstWork = 129;
						MemSetBuffer(ref sigArray, 0, 300); iSigSize = 300;
						if (iCardRes > 0)
						{
							iSetMax = 129; timSigStep.Enabled = true; iCardRes = MakeSignatur(sName, sFile1, ref sigArray, ref iSigSize, ref sFile); timSigStep.Enabled = false;
						}
						iIstWork = 129;
					};
				};

				// Load Stage 11
				{// "0504"
					iReadRes = 100; sFile = "00 00"; sStr = "";
					sName = "2G_Driver_Activity_Data";
					sFile1 = "0504";
					iCardRes = SetFile(sFile1, ref iReadRes, ref sFile, ref sStr);
					if (iCardRes > 0)
					{
						strListDebug.Insert(0, "Sel IO " + sName + " C:" + sFile1 + " H:" + sFile);
					}
					else
					{
						strListDebug.Insert(0, "Sel NOT IO " + sName + " C:" + sFile1 + " H:" + sFile);
					};
					if (iCardRes > 0)
					{
						// This is the largest read, length 13780, and it takes the widest progress
						// span, from 209 to 279.
						iLen = 13780; iCardRes = ReadDriverFile(sName, sFile1, iLen, ref sStr);

						iIstWork = 209;
						MemSetBuffer(ref sigArray, 0, 300); iSigSize = 300;
						if (iCardRes > 0)
						{
							iSetMax = 279; timSigStep.Enabled = true; iCardRes = MakeSignatur(sName, sFile1, ref sigArray, ref iSigSize, ref sFile); timSigStep.Enabled = false;
						}
						iIstWork = 279;
					};
				};

				// Load Stage 12
				{// "0505"
					iReadRes = 100; sFile = "00 00"; sStr = "";
					sName = "2G_Vehicles_Used";
					sFile1 = "0505";
					iCardRes = SetFile(sFile1, ref iReadRes, ref sFile, ref sStr);
					iIstWork = 281;
					if (iCardRes > 0)
					{
						strListDebug.Insert(0, "Sel IO " + sName + " C:" + sFile1 + " H:" + sFile);
					}
					else
					{
						strListDebug.Insert(0, "Sel NOT IO " + sName + " C:" + sFile1 + " H:" + sFile);
					};
					if (iCardRes > 0)
					{
						iLen = 9602; iCardRes = ReadDriverFile(sName, sFile1, iLen, ref sStr);

						iIstWork = 329;
						MemSetBuffer(ref sigArray, 0, 300); iSigSize = 300;
						if (iCardRes > 0)
						{
							iSetMax = 379; timSigStep.Enabled = true; iCardRes = MakeSignatur(sName, sFile1, ref sigArray, ref iSigSize, ref sFile); timSigStep.Enabled = false;
						}
						iIstWork = 379;
					};
				};

				// Load Stage 13
				{// "0506"
					iReadRes = 100; sFile = "00 00"; sStr = "";
					sName = "2G_Places";
					sFile1 = "0506";
					iCardRes = SetFile(sFile1, ref iReadRes, ref sFile, ref sStr);
					if (iCardRes > 0)
					{
						strListDebug.Insert(0, "Sel IO " + sName + " C:" + sFile1 + " H:" + sFile);
					}
					else
					{
						strListDebug.Insert(0, "Sel NOT IO " + sName + " C:" + sFile1 + " H:" + sFile);
					};
					if (iCardRes > 0)
					{
						iLen = 2354; iCardRes = ReadDriverFile(sName, sFile1, iLen, ref sStr);

						iIstWork = 394;
						MemSetBuffer(ref sigArray, 0, 300); iSigSize = 300;
						if (iCardRes > 0)
						{
							iSetMax = 409; timSigStep.Enabled = true; iCardRes = MakeSignatur(sName, sFile1, ref sigArray, ref iSigSize, ref sFile); timSigStep.Enabled = false;
						}
						iIstWork = 409;
					};
				};

				// Load Stage 14
				{// "0507"
					iReadRes = 100; sFile = "00 00"; sStr = "";
					sName = "2G_Current_Usage";
					sFile1 = "0507";
					iCardRes = SetFile(sFile1, ref iReadRes, ref sFile, ref sStr);
					if (iCardRes > 0)
					{
						strListDebug.Insert(0, "Sel IO " + sName + " C:" + sFile1 + " H:" + sFile);
					}
					else
					{
						strListDebug.Insert(0, "Sel NOT IO " + sName + " C:" + sFile1 + " H:" + sFile);
					};
					if (iCardRes > 0)
					{
						iLen = 19; iCardRes = ReadDriverFile(sName, sFile1, iLen, ref sStr);

						iIstWork = 414;
						MemSetBuffer(ref sigArray, 0, 300); iSigSize = 300;
						if (iCardRes > 0)
						{
							iSetMax = 419; timSigStep.Enabled = true; iCardRes = MakeSignatur(sName, sFile1, ref sigArray, ref iSigSize, ref sFile); timSigStep.Enabled = false;
						}
						iIstWork = 419;
					};
				};

				// Load Stage 15
				{// "0508"
					iReadRes = 100; sFile = "00 00"; sStr = "";
					sName = "2G_Control_Activity_Data";
					sFile1 = "0508";
					iCardRes = SetFile(sFile1, ref iReadRes, ref sFile, ref sStr);
					if (iCardRes > 0)
					{
						strListDebug.Insert(0, "Sel IO " + sName + " C:" + sFile1 + " H:" + sFile);
					}
					else
					{
						strListDebug.Insert(0, "Sel NOT IO " + sName + " C:" + sFile1 + " H:" + sFile);
					};
					if (iCardRes > 0)
					{
						iLen = 46; iCardRes = ReadDriverFile(sName, sFile1, iLen, ref sStr);

						iIstWork = 429;
						MemSetBuffer(ref sigArray, 0, 300); iSigSize = 300;
						if (iCardRes > 0)
						{
							iSetMax = 439; timSigStep.Enabled = true; iCardRes = MakeSignatur(sName, sFile1, ref sigArray, ref iSigSize, ref sFile); timSigStep.Enabled = false;
						}
						iIstWork = 439;
					};
				};

				// Load Stage 16
				{// "0522"
					iReadRes = 100; sFile = "00 00"; sStr = "";
					sName = "2G_Specific_Conditions";
					sFile1 = "0522";
					iCardRes = SetFile(sFile1, ref iReadRes, ref sFile, ref sStr);
					if (iCardRes > 0)
					{
						strListDebug.Insert(0, "Sel IO " + sName + " C:" + sFile1 + " H:" + sFile);
					}
					else
					{
						strListDebug.Insert(0, "Sel NOT IO " + sName + " C:" + sFile1 + " H:" + sFile);
					};
					if (iCardRes > 0)
					{
						iLen = 562; iCardRes = ReadDriverFile(sName, sFile1, iLen, ref sStr);

						iIstWork = 449;
						MemSetBuffer(ref sigArray, 0, 300); iSigSize = 300;
						if (iCardRes > 0)
						{
							iSetMax = 459; timSigStep.Enabled = true; iCardRes = MakeSignatur(sName, sFile1, ref sigArray, ref iSigSize, ref sFile); timSigStep.Enabled = false;
						}
						iIstWork = 459;
					};
				};

				// Load Stage 17
				{// "0523"
					iReadRes = 100; sFile = "00 00"; sStr = "";
					sName = "2G_VehicleUnits_Used";
					sFile1 = "0523";
					iCardRes = SetFile(sFile1, ref iReadRes, ref sFile, ref sStr);
					if (iCardRes > 0)
					{
						strListDebug.Insert(0, "Sel IO " + sName + " C:" + sFile1 + " H:" + sFile);
					}
					else
					{
						strListDebug.Insert(0, "Sel NOT IO " + sName + " C:" + sFile1 + " H:" + sFile);
					};
					if (iCardRes > 0)
					{
						iLen = 2002; iCardRes = ReadDriverFile(sName, sFile1, iLen, ref sStr);

						iIstWork = 479;
						MemSetBuffer(ref sigArray, 0, 300); iSigSize = 300;
						if (iCardRes > 0)
						{
							iSetMax = 499; timSigStep.Enabled = true; iCardRes = MakeSignatur(sName, sFile1, ref sigArray, ref iSigSize, ref sFile); timSigStep.Enabled = false;
						}
						iIstWork = 499;
					};
				};

				// Load Stage 18
				{// "0524"
					iReadRes = 100; sFile = "00 00"; sStr = "";
					sName = "2G_GNSS_Places";
					sFile1 = "0524";
					iCardRes = SetFile(sFile1, ref iReadRes, ref sFile, ref sStr);
					if (iCardRes > 0)
					{
						strListDebug.Insert(0, "Sel IO " + sName + " C:" + sFile1 + " H:" + sFile);
					}
					else
					{
						strListDebug.Insert(0, "Sel NOT IO " + sName + " C:" + sFile1 + " H:" + sFile);
					};
					if (iCardRes > 0)
					{
						// Unlike the other stages, this one selects the file a second time and
						// reads only when that second select returns exactly 1, not any positive
						// value. iLen is set to 12100 before that check, so it stays 12100 even if
						// the read is skipped.
						iLen = 12100;
						iCardRes = SetFile(sFile1, ref iReadRes, ref sFile, ref sStr);
						if (iCardRes == 1)
						{
							iCardRes = ReadDriverFile(sName, sFile1, iLen, ref sStr);

							iIstWork = 529;
							MemSetBuffer(ref sigArray, 0, 300); iSigSize = 300;
							if (iCardRes > 0)
							{
								// The file is selected once more before signing, and that select
								// result is replaced at once by the result of MakeSignatur.
								iCardRes = SetFile(sFile1, ref iReadRes, ref sFile, ref sStr);

								iSetMax = 559; timSigStep.Enabled = true; iCardRes = MakeSignatur(sName, sFile1, ref sigArray, ref iSigSize, ref sFile); timSigStep.Enabled = false;
							}
						};
						// iIstWork reaches 559 here whether or not the read ran, one below
						// iSollWork.
						iIstWork = 559;
					};
				};
				{// "050E"
					// After all stages, file 050E is selected again and WriteDriverFile is called
					// with 2 as its first argument, whatever the select returned. iLen keeps the
					// last value a stage assigned: 12100 when stage 18's first select succeeded,
					// otherwise the value from the last earlier stage that got past its select,
					// such as 2002 from stage 17.
					iReadRes = 100; sFile = "00 00"; sStr = "";
					sName = "2G_Card_Download";
					sFile1 = "050E";
					iCardRes = SetFile(sFile1, ref iReadRes, ref sFile, ref sStr);
					iCardRes = WriteDriverFile(2, sName, sFile1, iLen, ref sStr);
				};
			};

		// The path is built on both the normal and the aborted route: sWorkPath, then C_, the
		// surname and first-name parts, and DTStart as year-month-day_hour-minute-second. With
		// names ABC and DE, the file name starts with C_ABC_DE_, followed by the time and .ddd. If
		// stage 6 did not run, the holder fields keep the values they had before this call.
		wr_end:
			sDDDFile = this.sWorkPath + "\\C_" + ToFileNamePart(this.sHolderSurName) + "_" + ToFileNamePart(this.sHolderFirstName) + "_" + DTStart.ToString("yyyy-MM-dd_HH-mm-ss") + ".ddd";
			// Setting iIstWork to iSollWork marks progress as complete, even after an abort.
			iIstWork = iSollWork;
			// The result is iReadRes as the final 050E SetFile left it, or 0 when no stage ran.
			return iReadRes;
		}
    }
}
