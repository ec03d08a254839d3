using System;
using System.IO;
using System.Text;
using System.Collections.Generic;

namespace FITSIO
{
    public class FITSWriter : IDisposable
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
        /// Create new instance of FITSWriter class using existing FileStream Object
        /// </summary>
        /// <param name="stream">Stream object opened file stream</param>
        public FITSWriter(Stream stream)
        {
            this.stream = stream;
        }

        /// <summary>
        /// Create new instance of FITSWriter class by opening filestream in write mode
        /// </summary>
        /// 
        /// <param name="filename">File name to open</param>
        public FITSWriter(string filename)
        {
            stream = new FileStream(filename, FileMode.Create, FileAccess.Write);
        }

        #endregion

        #region WRITE

        /// <summary>
        /// Writes the given header cards and pads the stream to a full block
        /// </summary>
        public void writeHDU(List<FITSCard> hdu)
        {
            foreach (FITSCard item in hdu)
            {
                try
                {
                    byte[] b = Encoding.ASCII.GetBytes(item.ToString());
                    stream.Write(b, 0, b.Length);
                }
                catch (Exception ex)
                {
                    throw new Exception("Error " + item.Key + ", " + ex.Message);
                }
            }
            writeFill();
        }

        public void writeFill()
        {

            int i = (int)(stream.Position % 2880);

            if (i > 0)
            {
                i = 2880 - i;
                string str = new string(' ', i);

                byte[] ba = Encoding.ASCII.GetBytes(str);
                stream.Write(ba, 0, ba.Length);
                ba = null;
            }
        }

        /// <summary>
        /// Writes raw data from buffer, no byte swapping or any other external operation occurs since writeBytes
        /// is supposed to be used with already operated data. E.g. when a data unit is modified.
        /// </summary>
        /// <param name="buffer">buffer containing the data to write</param>
        public void writeBytes(byte[] buffer)
        {
            stream.Write(buffer, 0, buffer.Length);
        }

        public void write(byte[] buffer, int words, int wordlen)
        {
            FITShelper.SwapEndian(buffer, wordlen);
            stream.Write(buffer, 0, wordlen * words);
        }

        /// <summary>
        /// Writes the floating point values to the output stream
        /// </summary>
        /// <param name="values">The values to write</param>
        public void writeDouble(double[] values)
        {
            byte[] writeBuffer = new byte[values.Length * 8];
            System.Buffer.BlockCopy(values, 0, writeBuffer, 0, writeBuffer.Length);

            FITShelper.SwapEndian(writeBuffer, 8);   // Swap 64-bit words           
            stream.Write(writeBuffer, 0, writeBuffer.Length);
        }

        /// <summary>
        /// Write a single 64-bit double precision floating point value
        /// </summary>
        /// <param name="value">Value to write</param>
        public void writeDouble(double value)
        {
            this.writeDouble(new double[] { value });
        }

        /// <summary>
        /// Writes the floating point values to the output stream
        /// </summary>
        /// <param name="values">The values to write</param>
        public void writeFloat(float[] values)
        {
            byte[] writeBuffer = new byte[values.Length * 4];
            System.Buffer.BlockCopy(values, 0, writeBuffer, 0, writeBuffer.Length);

            FITShelper.SwapEndian(writeBuffer, 4);   // Swap 32-bit words           
            stream.Write(writeBuffer, 0, writeBuffer.Length);
        }

        /// <summary>
        /// Write a single 32-bit floating point value
        /// </summary>
        /// <param name="value">Value to write</param>
        public void writeFloat(float value)
        {
            this.writeFloat(new float[] { value });
        }

        /// <summary>
        /// Writes the integer values to the output stream
        /// </summary>
        /// <param name="values">The values to write</param>
        public void writeInteger(int[] values)
        {
            byte[] writeBuffer = new byte[values.Length * 4];
            System.Buffer.BlockCopy(values, 0, writeBuffer, 0, writeBuffer.Length);

            FITShelper.SwapEndian(writeBuffer, 4);   // Swap 32-bit words           
            stream.Write(writeBuffer, 0, writeBuffer.Length);
        }

        /// <summary>
        /// Write a single 32-bit integer value
        /// </summary>
        /// <param name="value">Value to write</param>
        public void writeInteger(int value)
        {
            writeInteger(new int[] { value });
        }

        /// <summary>
        /// Writes the short values to the output stream
        /// </summary>
        /// <param name="values">The values to write</param>
        public void writeShort(short[] values)
        {
            byte[] writeBuffer = new byte[values.Length * 2];
            System.Buffer.BlockCopy(values, 0, writeBuffer, 0, writeBuffer.Length);

            FITShelper.SwapEndian(writeBuffer, 2);   // Swap 16-bit words           
            stream.Write(writeBuffer, 0, writeBuffer.Length);
        }

        /// <summary>
        /// Write a single 16-bit short value
        /// </summary>
        /// <param name="value">Value to write</param>
        public void writeShort(short value)
        {
            this.writeShort(new short[] { value });
        }

        #endregion

        #region DISPOSE

        private bool disposed = false;

        /// <summary>
        /// Dispose this FITSWriter object, setting appropriate fields to null value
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
                        if (stream.CanWrite)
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
