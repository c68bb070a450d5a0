// Stand-in for the smart-card framework (GS.SCard, GS.PCSC, GS.SCard.Const). The reader and the card
// are devices and are simulated: one reader, named by SCARD_READER, holding a card when SCARD_CARD names
// a tachograph card image (.ddd: records of file ID, appendix, length, data).
using System;
using System.Collections.Generic;
using System.IO;
using GS.SCard.Const;

namespace GS.SCard.Const
{
    public enum SCARD_SCOPE { System }

    public enum SCARD_SHARE_MODE { Exclusive }

    public enum SCARD_PROTOCOL { Tx }
}

namespace GS.SCard
{
    public class WinSCard
    {
        public string[] ReaderNames = new string[0];

        internal SimulatedCard Card;

        public string[] ListReaders()
        {
            // Always reports exactly one reader, named by SCARD_READER or the built-in default,
            // whether or not any device is attached; a real PC/SC reader list reports the readers
            // the system actually has.
            ReaderNames = new string[] { SimulatedCard.ReaderName };
            return ReaderNames;
        }

        /// <summary>
        /// receiveLength: size of the receive buffer in, length of the answer out.
        /// </summary>
        public void Transmit(byte[] send, int sendLength, byte[] receive, ref int receiveLength)
        {
            if (Card == null)
                throw new InvalidOperationException("No card connected");
            byte[] answer = Card.Answer(send, sendLength);
            if (answer.Length > receiveLength)
                throw new InvalidOperationException("Receive buffer too small");
            Array.Copy(answer, receive, answer.Length);
            receiveLength = answer.Length;
        }

        public void Disconnect()
        {
            Card = null;
        }
    }

    internal class SimulatedCard
    {
        private static readonly byte[] Gen1Aid = { 0xFF, 0x54, 0x41, 0x43, 0x48, 0x4F };
        private static readonly byte[] Gen2Aid = { 0xFF, 0x53, 0x4D, 0x52, 0x44, 0x54 };
        private static readonly byte[] OK = { 0x90, 0x00 };
        private static readonly byte[] NotFound = { 0x6A, 0x82 };

        // Files by (generation << 16 | file ID); generation 0 holds the card level files 0002, 0005, 0006.
        private readonly Dictionary<int, byte[]> files = new Dictionary<int, byte[]>();
        private readonly Dictionary<int, byte[]> signatures = new Dictionary<int, byte[]>();
        private int application = 1;
        private int selected = -1;
        private int hashed = -1;

        public static string ReaderName
        {
            get { return Environment.GetEnvironmentVariable("SCARD_READER") ?? "OMNIKEY CardMan 3121 00 00"; }
        }

        public static bool Present
        {
            get
            {
                string image = Environment.GetEnvironmentVariable("SCARD_CARD");
                return !string.IsNullOrEmpty(image) && File.Exists(image);
            }
        }

        public SimulatedCard()
        {
            byte[] image = File.ReadAllBytes(Environment.GetEnvironmentVariable("SCARD_CARD"));
            for (int i = 0; i + 5 <= image.Length;)
            {
                int id = image[i] * 256 + image[i + 1];
                int appendix = image[i + 2];
                int length = image[i + 3] * 256 + image[i + 4];
                byte[] data = new byte[Math.Min(length, image.Length - i - 5)];
                Array.Copy(image, i + 5, data, 0, data.Length);
                i += 5 + length;
                int key = Key(IsCardLevel(id) ? 0 : appendix < 2 ? 1 : 2, id);
                if (appendix % 2 == 1)
                    signatures[key] = data;
                else
                    files[key] = data;
            }
        }

        private static int Key(int generation, int id)
        {
            return generation << 16 | id;
        }

        private static bool IsCardLevel(int id)
        {
            return id == 0x0002 || id == 0x0005 || id == 0x0006;
        }

        private bool HasApplication(int generation)
        {
            foreach (int key in files.Keys)
                if (key >> 16 == generation)
                    return true;
            return false;
        }

        private bool Select(int generation)
        {
            if (!HasApplication(generation))
                return false;
            application = generation;
            selected = -1;
            return true;
        }

        private static bool IsAid(byte[] send, byte[] aid)
        {
            for (int i = 0; i < aid.Length; i++)
                if (send[5 + i] != aid[i])
                    return false;
            return true;
        }

        private static byte[] WithOK(byte[] data)
        {
            byte[] answer = new byte[data.Length + 2];
            Array.Copy(data, answer, data.Length);
            answer[data.Length] = 0x90;
            return answer;
        }

        public byte[] Answer(byte[] send, int sendLength)
        {
            int ins = send[1], p1 = send[2], p2 = send[3];
            if (send[0] == 0x00 && ins == 0xA4 && p1 == 0x04 && send[4] == 6)
            {
                if (IsAid(send, Gen1Aid))
                    return Select(1) ? OK : NotFound;
                if (IsAid(send, Gen2Aid))
                    return Select(2) ? OK : NotFound;
                return NotFound;
            }
            if (send[0] == 0x00 && ins == 0xA4 && p1 == 0x02 && send[4] == 2)
            {
                int id = send[5] * 256 + send[6];
                if (id == 0x0500)
                    return Select(1) ? OK : NotFound;
                int key = Key(IsCardLevel(id) ? 0 : application, id);
                selected = files.ContainsKey(key) ? key : -1;
                return selected < 0 ? NotFound : OK;
            }
            if (send[0] == 0x00 && ins == 0xB0)
            {
                if (selected < 0)
                    return NotFound;
                byte[] file = files[selected];
                int offset = p1 * 256 + p2;
                int le = send[4];
                if (offset >= file.Length)
                    return new byte[] { 0x6B, 0x00 };
                if (le > file.Length - offset)
                    return new byte[] { 0x6C, (byte)(file.Length - offset) };
                byte[] data = new byte[le];
                Array.Copy(file, offset, data, 0, le);
                return WithOK(data);
            }
            if (send[0] == 0x80 && ins == 0x2A && p1 == 0x90 && p2 == 0x00)
            {
                hashed = selected;
                return selected < 0 ? NotFound : OK;
            }
            if (send[0] == 0x00 && ins == 0x2A && p1 == 0x9E && p2 == 0x9A)
            {
                byte[] signature;
                if (!signatures.TryGetValue(hashed, out signature))
                    return new byte[] { 0x6A, 0x88 };
                return WithOK(signature);
            }
            if (send[0] == 0x00 && ins == 0xD6)
            {
                if (selected < 0)
                    return NotFound;
                Array.Copy(send, 5, files[selected], p1 * 256 + p2, send[4]);
                return OK;
            }
            return new byte[] { 0x6D, 0x00 };
        }
    }
}

namespace GS.PCSC
{
    using GS.SCard;

    public class PCSCReader
    {
        private string reader;

        /// <summary>
        /// Transmits to the card that ActivateCard connected.
        /// </summary>
        public WinSCard SCard = new WinSCard();

        public void Connect(string reader, SCARD_SCOPE scope)
        {
            this.reader = reader;
        }

        public void ActivateCard(SCARD_SHARE_MODE mode, SCARD_PROTOCOL protocol)
        {
            if (reader != SimulatedCard.ReaderName)
                throw new InvalidOperationException("Unknown reader: " + reader);
            if (!SimulatedCard.Present)
                throw new InvalidOperationException("No card in reader " + reader);
            SCard.Card = new SimulatedCard();
        }

        public void Disconnect()
        {
            reader = null;
            SCard.Disconnect();
        }
    }
}
