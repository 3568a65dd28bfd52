// Stands in for the endian utilities of a utility library ("MiscUtil": EndianBitConverter, Endianness,
// EndianBinaryReader, EndianBinaryWriter), in the namespace where Fishbowl.cs uses them, with the
// members that it calls.
using System;
using System.IO;

namespace FenviVel.Fishbowl
{
    public enum Endianness
    {
        LittleEndian,
        BigEndian
    }

    /// <summary>
    /// Converts numbers to and from bytes in the order that a subclass lays them out.
    /// </summary>
    public abstract class EndianBitConverter
    {
        public abstract bool IsLittleEndian();

        public abstract Endianness Endianness { get; }

        protected abstract void CopyBytesImpl(long value, int bytes, byte[] buffer, int index);

        protected abstract long FromBytes(byte[] buffer, int startIndex, int bytesToConvert);

        public byte[] GetBytes(int value)
        {
            byte[] buffer = new byte[4];
            CopyBytesImpl(value, 4, buffer, 0);
            return buffer;
        }

        public int ToInt32(byte[] value, int startIndex)
        {
            return unchecked((int)FromBytes(value, startIndex, 4));
        }
    }

    public class EndianBinaryWriter
    {
        private readonly EndianBitConverter bitConverter;
        private readonly Stream stream;

        public EndianBinaryWriter(EndianBitConverter bitConverter, Stream stream)
        {
            this.bitConverter = bitConverter;
            this.stream = stream;
        }

        public void Write(int value)
        {
            Write(bitConverter.GetBytes(value));
        }

        public void Write(byte[] value)
        {
            stream.Write(value, 0, value.Length);
        }

        public void Flush()
        {
            stream.Flush();
        }
    }

    public class EndianBinaryReader
    {
        private readonly EndianBitConverter bitConverter;
        private readonly Stream stream;

        public EndianBinaryReader(EndianBitConverter bitConverter, Stream stream)
        {
            this.bitConverter = bitConverter;
            this.stream = stream;
        }

        public int ReadInt32()
        {
            byte[] buffer = new byte[4];
            if (Read(buffer, 0, 4) < 4)
            {
                throw new EndOfStreamException();
            }
            return bitConverter.ToInt32(buffer, 0);
        }

        /// <summary>
        /// Reads until count bytes are in or the stream ends; returns how many were read.
        /// </summary>
        public int Read(byte[] buffer, int index, int count)
        {
            int read = 0;
            int chunk;
            while (read < count && (chunk = stream.Read(buffer, index + read, count - read)) > 0)
            {
                read += chunk;
            }
            return read;
        }
    }
}
