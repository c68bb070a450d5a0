/*
 * Renames a card container file after its card holder. Main takes the path from a /F= argument,
 * and EncodeFile reads the bytes through ReadContainer, parses them as a Container, builds a name
 * from the holder and the current time, and moves the file to that name in the same folder. The
 * process exit code gives the result: 1 after a rename, 0 when no file was given or anything
 * failed.
 */
using System;
using System.IO;
using System.Reflection;
using GARTENIA.Common;
using GARTENIA.Tacho;


namespace CardContainerEncoder
{
    class Program
    {
        static void Main(string[] args)
        {
            string filename = "";

            // Relative /F= paths resolve against the executable's folder, not the folder the
            // process was started from.
            Environment.CurrentDirectory = Path.GetDirectoryName(Assembly.GetEntryAssembly().Location);

            try
            {
                if (args != null)
                {
                    foreach (string arg in args)
                    {
                        // Arguments shorter than three characters are skipped so that Substring(0,
                        // 3) cannot throw.
                        if (arg == null || arg.Trim().Length < 3)
                            continue;

                        // The prefix is matched case-insensitively, so "/f=card.bin" sets filename
                        // to "card.bin"; if several /F= arguments are given, the last one wins.
                        string argument = arg.Trim().Substring(0, 3).ToUpper();


                        if (argument == "/F=")
                            filename = arg.Trim().Substring(3);
                    }
                }


                // A missing filename exits with 0, the same code as a failure.
                if (filename == "")
                    Environment.Exit(0); 
                else
                    Environment.Exit(EncodeFile(filename));
            }
            catch (Exception ex)
            {
                Environment.Exit(0);  // anything wents wrong return 0 means failed
            }
        }

        static int EncodeFile(string sFilename)
        {
            int exitCode = 0;

            try
            {
                byte[] container = ReadContainer(sFilename);
                if ((container != null) && (container.Length != 0))
                {
                    Container c = new Container(container);
                    if (c.Card != null)
                    {
						string cardHolderName = "";

						// A card type not listed here leaves cardHolderName empty, so the new name
						// becomes "C__" followed by the timestamp.
						switch (c.Card.CardType.ToInt32())
						{
							case (int)Equipment.DriverCard:
								var dr_holder = c.Card.DriverCardIdentification.DriverCardHolderIdentification;
								cardHolderName = dr_holder.CardHolderName.HolderSurname.ToString().Trim() + "_" + dr_holder.CardHolderName.HolderFirstNames.ToString().Trim();
								break;
							case (int)Equipment.WorkshopCard:
								var ws_holder = c.Card.WorkshopCardIdentification.WorkshopCardHolderIdentification;
								cardHolderName = ws_holder.CardHolderName.HolderSurname.ToString().Trim() + "_" + ws_holder.CardHolderName.HolderFirstNames.ToString().Trim();
								break;
							case (int)Equipment.CompanyCard:
								cardHolderName = c.Card.CompanyCardIdentification.CompanyCardHolderIdentification.CompanyName.ToString().Trim();
								break;
							case (int)Equipment.ControlCard:
								cardHolderName = c.Card.ControlCardIdentification.ControlCardHolderIdentification.ControlBodyName.ToString().Trim();
								break;
						}

						string fn = $"C_{Functions.CleanFileName(cardHolderName)}_{DateTime.Now.ToString("yyyy-MM-dd_HH-mm-ss")}.dlc";
						// File.Move throws if a file with the new name already exists; the catch
						// turns that into exit code 0.
						File.Move(sFilename, Path.Combine(Path.GetDirectoryName(sFilename), fn));

						exitCode = 1;
                    }
                }
                
            }
            catch (Exception ex)
            {
                return 0;
            }

            return exitCode;
        }

        /// <summary>
        /// Any read error returns null, which EncodeFile treats as a failure just like an empty
        /// file.
        /// </summary>
        static byte[] ReadContainer(string Filename)
        {
            try
            {
                FileStream fs = new FileStream(Filename, FileMode.Open, FileAccess.Read, FileShare.Read);
                byte[] Container = new byte[fs.Length];
                fs.Read(Container, 0, (int)(fs.Length));
                fs.Close();

                return Container;
            }
            catch (Exception ex)
            {
                return null;
            }
        }
    }
}
