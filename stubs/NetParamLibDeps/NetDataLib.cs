// Replacement for the NetDataLib library (not the original): only the members NetParamLibCS calls.
using System;
using System.IO;
using System.Text;

namespace NetDataLib
{
    /// <summary>
    /// Values on a stream: an int is four bytes, little-endian; a bool one byte; a string its bytes
    /// in DefaultEncoding, ended by a zero byte or by the end of the stream, so plain text such as
    /// "Double(1.5)" reads as one string. A Get that finds too few bytes returns false.
    /// </summary>
    public static class DataSerialization
    {
        /// <summary>A single-byte encoding: each byte is one char, so UTF-8 bytes pass through unchanged.</summary>
        public static readonly Encoding DefaultEncoding = Encoding.GetEncoding(28591);

        public static void PushIntOntoStream(MemoryStream stream, int value)
        {
            stream.Write(BitConverter.GetBytes(value), 0, 4);
        }

        public static void PushBoolOntoStream(MemoryStream stream, bool value)
        {
            stream.WriteByte(value ? (byte)1 : (byte)0);
        }

        public static void PushStringOntoStream(MemoryStream stream, string value)
        {
            byte[] bytes = DefaultEncoding.GetBytes(value);
            stream.Write(bytes, 0, bytes.Length);
            stream.WriteByte(0);
        }

        private static bool read(MemoryStream stream, int count, out byte[] bytes)
        {
            bytes = new byte[count];
            if (stream.Length - stream.Position < count)
                return false;
            stream.Read(bytes, 0, count);
            return true;
        }

        public static bool GetIntFromStream(MemoryStream stream, ref int value)
        {
            byte[] bytes;
            if (!read(stream, 4, out bytes))
                return false;
            value = BitConverter.ToInt32(bytes, 0);
            return true;
        }

        public static bool GetBoolFromStream(MemoryStream stream, ref bool value)
        {
            byte[] bytes;
            if (!read(stream, 1, out bytes))
                return false;
            value = bytes[0] != 0;
            return true;
        }

        public static bool GetStringFromStream(MemoryStream stream, ref string value)
        {
            if (stream.Position >= stream.Length)
                return false;
            var bytes = new MemoryStream();
            int b;
            while ((b = stream.ReadByte()) > 0)
                bytes.WriteByte((byte)b);
            value = DefaultEncoding.GetString(bytes.ToArray());
            return true;
        }
    }
}
