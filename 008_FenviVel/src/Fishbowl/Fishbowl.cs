/*
 * Sends text commands to a server over TCP and reads its text replies, with the length of each
 * message written in big-endian byte order. BigEndianBitConverter supplies that byte order to the
 * writer and reader that ConnectionObject wraps around the socket stream. The constructor opens
 * the connection, and each sendCommand call reuses it. ReadFully is a separate helper that drains
 * any stream into an array of exactly the length read.
 */
using System;
using System.Net.Sockets;
using System.IO;
using System.Text;
using System.Threading;

namespace FenviVel.Fishbowl
{
    #region Class BigEndianBitConverter
    internal sealed class BigEndianBitConverter : EndianBitConverter
    {
        public sealed override bool IsLittleEndian()
        {
            return false;
        }
        public sealed override Endianness Endianness
        {
            get { return Endianness.BigEndian; }
        }
        protected override void CopyBytesImpl(long value, int bytes, byte[] buffer, int index)
        {
            // The last byte of the span gets the lowest byte, so the most significant byte lands
            // at index; e.g. value 0x0102 with bytes 2 and index 0 sets buffer[1]=0x02, then
            // buffer[0]=0x01.
            int endOffset = index + bytes - 1;
            for (int i = 0; i < bytes; i++)
            {
                buffer[endOffset - i] = unchecked((byte)(value & 0xff));
                value >>= 8;
            }
        }
        protected override long FromBytes(byte[] buffer, int startIndex, int bytesToConvert)
        {
            long ret = 0;
            for (int i = 0; i < bytesToConvert; i++)
            {
                // Each step shifts the result up one byte and appends the next byte, so bytes 01
                // 02 give 0x0102, which is 258.
                ret = unchecked((ret << 8) | buffer[startIndex + i]);
            }
            return ret;
        }
    }
    #endregion Class BigEndianBitConverter

    #region Class ConnectionObject
    internal class ConnectionObject
    {
        private TcpClient tc;
        private NetworkStream tcS;
        private EndianBinaryWriter bw;
        private EndianBinaryReader br;
        public ConnectionObject(string host, int port)
        {

            tc = new TcpClient(host, port);
            tcS = tc.GetStream();

            bw = new EndianBinaryWriter(new BigEndianBitConverter(), tcS);
            br = new EndianBinaryReader(new BigEndianBitConverter(), tcS);
        }

        public string sendCommand(string command, int timeout)
        {
            try
            {
                bw = new EndianBinaryWriter(new BigEndianBitConverter(), tcS);
                ASCIIEncoding asen = new ASCIIEncoding();
                byte[] toSend = asen.GetBytes(command);

                // The byte count goes out before the payload, and the reply is read back in the
                // same count-then-bytes form.
                bw.Write(toSend.Length);
                bw.Write(toSend);
                bw.Flush();
                // Waits the given number of milliseconds before reading the reply.
                Thread.Sleep(timeout);

                br = new EndianBinaryReader(new BigEndianBitConverter(), tcS);
                int numBytes = br.ReadInt32();
                byte[] recData = new byte[numBytes];
                br.Read(recData, 0, numBytes);
                return asen.GetString(recData, 0, numBytes);
            }
            catch (Exception)
            {
                // Any failure yields an empty string, so callers cannot tell an error apart from
                // an empty reply.
                return "";
            };
        }

        public static byte[] ReadFully(Stream stream, int initialLength)
        {
            // If we've been passed an unhelpful initial length, just
            // use 32K.
            if (initialLength < 1)
            {
                initialLength = 32768;
            }

            byte[] buffer = new byte[initialLength];
            int read = 0;

            int chunk;
            while ((chunk = stream.Read(buffer, read, buffer.Length - read)) > 0)
            {
                read += chunk;

                // If we've reached the end of our buffer, check to see if there's
                // any more information
                if (read == buffer.Length)
                {
                    int nextByte = stream.ReadByte();

                    // End of stream? If so, we're done
                    if (nextByte == -1)
                    {
                        return buffer;
                    }

                    // Nope. Resize the buffer, put in the byte we've just
                    // read, and continue
                    byte[] newBuffer = new byte[buffer.Length * 2];
                    Array.Copy(buffer, newBuffer, buffer.Length);
                    newBuffer[read] = (byte)nextByte;
                    buffer = newBuffer;
                    read++;
                }
            }
            // Buffer is now too big. Shrink it.
            byte[] ret = new byte[read];
            Array.Copy(buffer, ret, read);
            return ret;
        }
    }
    #endregion Class ConnectionObject
}
