/*
 * Checks the card reader licence and, unless TestCardReaderLicence reports ptNothing, runs
 * frmCardReader with the command-line arguments as sParamList; otherwise it shows the licence
 * information and ends.
 */
using System;
using System.Windows.Forms;

namespace GARTENIA
{
    static class Program
    {
        /// <summary>
        /// Created first in Main; being public static, the same instance is reachable from other
        /// code in the program.
        /// </summary>
        public static GarbageProviderEx goGarbagePrivderEx;

        public static string goGarbageV = "";

        /// <summary>
        /// Prüft die Lizenz und startet den Kartenleser mit den Aufrufparametern
        /// </summary>
        [STAThread]
        static void Main(string[] args)
        {
            goGarbagePrivderEx = new GarbageProviderEx();
            string sMeldung = "";
            if (goGarbagePrivderEx.TestCardReaderLicence(ref sMeldung) == GarbageProviderEx.enuProgType.ptNothing)
            {
                goGarbagePrivderEx.ViewLicenceInfo((int)GarbageProviderEx.enuProgType.ptCartReader);
                return;
            }
            frmCardReader oForm = new frmCardReader();
            oForm.sParamList = args;
            Application.Run(oForm);
        }
    }
}
