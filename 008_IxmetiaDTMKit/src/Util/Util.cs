using System;
using System.Text;
using System.Threading;

namespace Ixmetia.DTMKit.Util
{
    /// <summary>
    /// Guards a block against concurrent entry: <c>using (protector.Protect) { ... }</c>. The lock
    /// is re-entrant for the thread holding it.
    /// </summary>
    public class Protector
    {
        private readonly object mLock = new object();

        public IDisposable Protect
        {
            get
            {
                Monitor.Enter(mLock);
                return new Releaser(mLock);
            }
        }

        private sealed class Releaser : IDisposable
        {
            private object mLock;

            public Releaser(object lockObject)
            {
                mLock = lockObject;
            }

            public void Dispose()
            {
                if (mLock != null)
                {
                    Monitor.Exit(mLock);
                    mLock = null;
                }
            }
        }
    }

    /// <summary>
    /// Array helpers.
    /// </summary>
    public static class Array
    {
        /// <summary>True when both arrays hold equal elements in the same order.</summary>
        public static bool IsArrayContentEqual<T>(T[] a, T[] b)
        {
            if (a == null || b == null)
                return a == b;
            if (a.Length != b.Length)
                return false;
            for (int i = 0; i < a.Length; i++)
                if (!Equals(a[i], b[i]))
                    return false;
            return true;
        }
    }

    /// <summary>
    /// Character encodings of device strings.
    /// </summary>
    public static class Encoding
    {
        /// <summary>ISO 8859-1: one byte per character.</summary>
        public static readonly System.Text.Encoding IsoLatin1 = System.Text.Encoding.GetEncoding("iso-8859-1");
    }

    /// <summary>
    /// Conversions between hex strings (two hex digits per byte) and bytes or text.
    /// </summary>
    public static class String
    {
        public const string SpaceCharacterString = " ";

        /// <summary>Joins the hex bytes of the array, e.g. { "0A", "FF" } gives "0AFF".</summary>
        public static string ConvertStringArrayToString(string[] strings)
        {
            return string.Concat(strings);
        }

        /// <summary>"0AFF" (spaces allowed) gives { 0x0A, 0xFF }.</summary>
        public static byte[] ConvertHexStringToBytes(string hexString)
        {
            string hex = hexString.Replace(" ", "");
            if (hex.Length % 2 != 0)
                throw new FormatException("Odd number of hex digits: " + hexString);
            byte[] bytes = new byte[hex.Length / 2];
            for (int i = 0; i < bytes.Length; i++)
                bytes[i] = Convert.ToByte(hex.Substring(2 * i, 2), 16);
            return bytes;
        }

        /// <summary>The ISO Latin-1 text of the hex bytes.</summary>
        public static string ConvertHexStringToIsoLatin1(string hexString)
        {
            return Encoding.IsoLatin1.GetString(ConvertHexStringToBytes(hexString));
        }
    }

    /// <summary>
    /// HART packed ASCII: 6 bits per character, so 4 characters fill 3 bytes.
    /// </summary>
    public static class PackedString
    {
        public const int CharacterCountPer3Bytes = 4;
        public const int BytesCountPer4Characters = 3;

        /// <summary>
        /// Packs the text (upper-cased, padded with spaces) into byteLength bytes and returns them
        /// as a hex string.
        /// </summary>
        public static string ConvertStringToPackedHexString(string text, int byteLength)
        {
            int charCount = byteLength * CharacterCountPer3Bytes / BytesCountPer4Characters;
            string padded = (text ?? "").ToUpperInvariant().PadRight(charCount);
            byte[] bytes = new byte[byteLength];
            int bit = 0;
            foreach (char c in padded)
            {
                int code = c & 0x3F;
                for (int b = 5; b >= 0; b--, bit++)
                {
                    if (bit / 8 >= byteLength)
                        break;
                    if ((code & (1 << b)) != 0)
                        bytes[bit / 8] |= (byte)(0x80 >> (bit % 8));
                }
            }
            StringBuilder sb = new StringBuilder();
            foreach (byte b in bytes)
                sb.Append(b.ToString("X2"));
            return sb.ToString();
        }

        /// <summary>Unpacks the hex bytes (big endian) into text.</summary>
        public static string ConvertPackedStringToString(string[] hexBytes)
        {
            byte[] bytes = String.ConvertHexStringToBytes(String.ConvertStringArrayToString(hexBytes));
            StringBuilder sb = new StringBuilder();
            int bitCount = bytes.Length * 8;
            for (int bit = 0; bit + 6 <= bitCount; bit += 6)
            {
                int code = 0;
                for (int b = 0; b < 6; b++)
                {
                    int pos = bit + b;
                    code = (code << 1) | ((bytes[pos / 8] >> (7 - pos % 8)) & 1);
                }
                sb.Append((char)(code < 0x20 ? code + 0x40 : code));
            }
            return sb.ToString();
        }
    }
}
