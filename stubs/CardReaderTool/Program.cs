// Stand-in for the CardReaderTool helper program: writes "<reader names>|<1 or 0 per reader: a card
// answers>", both ;-separated, into the file named by its argument, using the stand-in smart-card
// framework.
using System;
using System.IO;
using GS.PCSC;
using GS.SCard;
using GS.SCard.Const;

namespace CardReaderTool
{
    static class Program
    {
        static void Main(string[] args)
        {
            string[] readers = new WinSCard().ListReaders();
            string[] cards = new string[readers.Length];
            for (int i = 0; i < readers.Length; i++)
            {
                PCSCReader reader = new PCSCReader();
                try
                {
                    reader.Connect(readers[i], SCARD_SCOPE.System);
                    reader.ActivateCard(SCARD_SHARE_MODE.Exclusive, SCARD_PROTOCOL.Tx);
                    cards[i] = "1";
                }
                catch (Exception)
                {
                    cards[i] = "0";
                }
                reader.Disconnect();
            }
            File.WriteAllText(args[0], string.Join(";", readers) + "|" + string.Join(";", cards));
        }
    }
}
