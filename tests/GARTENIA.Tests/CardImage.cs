using System;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using GARTENIA;

namespace GARTENIA.Tests
{
    /// <summary>
    /// Builds card images (.ddd records: file ID, appendix, length, data) and runs frmCardReader on them.
    /// </summary>
    static class CardImage
    {
        public static readonly string AppDir = AppDomain.CurrentDomain.BaseDirectory;

        static CardImage()
        {
            // The form's default container folder (C:\GARTENIA\...) lands below this folder.
            Environment.CurrentDirectory = NewDir();
        }

        public static byte[] Record(int id, int appendix, byte[] data)
        {
            byte[] header = { (byte)(id >> 8), (byte)id, (byte)appendix, (byte)(data.Length >> 8), (byte)data.Length };
            return header.Concat(data).ToArray();
        }

        public static byte[] Data(int length, int seed)
        {
            return Enumerable.Range(seed, length).Select(i => (byte)(i * 7)).ToArray();
        }

        public static byte[] AppId(int cardType, int length)
        {
            byte[] data = new byte[length];
            data[0] = (byte)cardType;
            return data;
        }

        /// <summary>
        /// 65 bytes of card identification, then each name as code page 1 and 35 bytes of text.
        /// </summary>
        public static byte[] Identification(int length, params string[] names)
        {
            byte[] data = Data(length, 1);
            for (int i = 0; i < names.Length; i++)
            {
                data[65 + 36 * i] = 1;
                Encoding.ASCII.GetBytes(names[i].PadRight(35)).CopyTo(data, 66 + 36 * i);
            }
            return data;
        }

        public static byte[] Join(params byte[][] parts)
        {
            return parts.SelectMany(p => p).ToArray();
        }

        public static string NewDir()
        {
            string dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            return dir;
        }

        public static string UseCard(byte[] image)
        {
            string file = Path.Combine(NewDir(), "card.ddd");
            File.WriteAllBytes(file, image);
            Environment.SetEnvironmentVariable("SCARD_CARD", file);
            return file;
        }

        /// <summary>
        /// Shows the form (Load, Shown) with args and points its folders at workDir.
        /// </summary>
        public static frmCardReader Open(string workDir, params string[] args)
        {
            frmCardReader form = new frmCardReader();
            form.sParamList = args;
            form.Show();
            Application.DoEvents();
            Directory.CreateDirectory(Path.Combine(workDir, "EU"));
            form.sAppPath = AppDir;
            form.sWorkPath = workDir;
            form.sUserWorkPath = workDir;
            form.bStartRun = true;
            form.bTh_Run = true;
            return form;
        }

        /// <summary>
        /// Reads the card image as the reader thread does.
        /// </summary>
        public static frmCardReader Read(byte[] image, string workDir, params string[] args)
        {
            UseCard(image);
            frmCardReader form = Open(workDir, args);
            form.RunThread();
            return form;
        }
    }
}
