using System;
using System.Linq;
using System.Text;
using System.IO;

namespace FITSIO
{
    public class FITSReader : IDisposable
    {
        #region STREAM

        private Stream stream;

        public Stream BaseStream
        {
            get
            {
                return stream;
            }            
            set
            {
                stream = value;
            }
        }

        public void Close()
        {
            stream.Close();
        }

        #endregion

        #region CONSTRUCTOR

        /// <summary>
        /// Create new instance of FITSReader class using existing FileStream Object
        /// </summary>
        /// <param name="stream">Stream object opened file stream</param>
        public FITSReader(Stream stream)
        {
            this.stream = stream;
        }

        /// <summary>
        /// Create new instance of FITSReader class by opening filestream in read mode
        /// </summary>
        /// 
        /// <param name="filename">File name to open</param>
        public FITSReader(string filename)
        {
            stream = new FileStream(filename, FileMode.Open, FileAccess.Read);
        }

        public FITSReader(string[] cardImages)
        {
            StringBuilder header = new System.Text.StringBuilder(cardImages.Length);                     
            foreach (string item in cardImages)
            {
                header.Append(item);
            }

            this.stream = new MemoryStream(Encoding.ASCII.GetBytes(header.ToString()));
        }

        #endregion

        #region READ

        /// <summary>
        /// Reads the specified number of 64 bit double precision floating point values
        /// </summary>
        /// <param name="words">Number of floating point values to read</param>
        /// <returns>The float array</returns>
        public float[] readDouble(int words)
        {
            byte[] readBuffer = new byte[words * 8];    // 8 bytes in 64bits
            if (readFully(readBuffer) < readBuffer.Length)
            { throw new Exception(Strings.read_error); }
            FITShelper.SwapEndian(readBuffer, 8); // Swap 64-bit words

            float[] values = new float[words];
            using (MemoryStream ms = new MemoryStream(readBuffer))
            {
                using (BinaryReader br = new BinaryReader(ms)) 
                {
                    for (int i = 0; i < words; i++) 
                    {
                        values[i] = (float)br.ReadDouble();
                    }
                }
            }
            return values;
        }

        /// <summary>
        /// Reads the specified number of 32 bit floating points
        /// </summary>
        /// <param name="words">Number of floating point values to read</param>
        /// <returns>The float array</returns>
        public float[] readFloat(int words)
        {
            byte[] readBuffer = new byte[words * 4];
            if (readFully(readBuffer) < readBuffer.Length)
            { throw new Exception(Strings.read_error); }

            FITShelper.SwapEndian(readBuffer, 4);   // Swap 32-bit words
            
            float[] ret = new float[words]; 
            System.Buffer.BlockCopy(readBuffer, 0, ret, 0, readBuffer.Length);
            
            return ret;
        }

        /// <summary>
        /// Reads the specified number of 32 bit signed integers
        /// </summary>
        /// <param name="words">Number of integers to read</param>
        /// <returns>The integer array</returns>
        public int[] readInteger(int words)
        {
            byte[] readBuffer = new byte[words * 4];
            if (readFully(readBuffer) < readBuffer.Length) { throw new Exception(Strings.read_error); }

            FITShelper.SwapEndian(readBuffer, 4);   // Swap 32-bit words

            int[] ret = new int[words];
            System.Buffer.BlockCopy(readBuffer, 0, ret, 0, readBuffer.Length);
            
            return ret;
        }

        /// <summary>
        /// Reads the specified number of 16 bit signed integers
        /// </summary>
        /// <param name="words">Number of integers to read</param>
        /// <returns>The integer array</returns>
        public short[] readShort(int words)
        {
            byte[] readBuffer = new byte[words * 2];
            if (readFully(readBuffer) < readBuffer.Length) { throw new Exception(Strings.read_error); }

            FITShelper.SwapEndian(readBuffer, 2);   // Swap 16-bit words

            short[] ret = new short[words];
            System.Buffer.BlockCopy(readBuffer, 0, ret, 0, readBuffer.Length);

            return ret;
        }

        public ushort[] readUInt16(int words)
        {
            byte[] readBuffer = new byte[words * 2];
            if (readFully(readBuffer) < readBuffer.Length) { throw new Exception(Strings.read_error); }

            FITShelper.SwapEndian(readBuffer, 2);   // Swap 16-bit words

            ushort[] ret = new ushort[words];
            System.Buffer.BlockCopy(readBuffer, 0, ret, 0, readBuffer.Length);

            return ret;
        }


        /// <summary>
        /// Reads 80 bytes of string data, containing FITS card
        /// </summary>
        /// <returns>Card data string</returns>
        public string readCard()
        {
            byte[] readBuffer = new byte[80];
            if (readFully(readBuffer) < readBuffer.Length)
            {
                throw new Exception(Strings.read_error);
            }
            return Encoding.ASCII.GetString(readBuffer);
        }

        /// <summary>
        /// Reads until the buffer is full or the stream ends; a stream may return fewer bytes per call
        /// </summary>
        /// <returns>Number of bytes read</returns>
        private int readFully(byte[] buffer)
        {
            int total = 0, count;
            while (total < buffer.Length && (count = stream.Read(buffer, total, buffer.Length - total)) > 0)
                total += count;
            return total;
        }

        #endregion

        #region DISPOSE

        private bool disposed = false;

        /// <summary>
        /// Dispose this FITSReader object, setting appropriate fields to null value
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                // If disposing equals true, dispose all managed and unmanaged resources.
                if (disposing)
                {
                    if (stream != null)
                    {
                        if (stream.CanRead)
                        {
                            stream.Close();
                            stream = null;
                        }
                    }
                }
                // Note disposing has been done.
                disposed = true;
            }
        }
        #endregion


    }
}
