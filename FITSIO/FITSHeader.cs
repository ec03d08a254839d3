using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.IO;

namespace FITSIO
{
    /// <summary>
    /// <para>Defines a FITS Header unit (HDU) as an ordered collection of FITS formatted cards.
    /// Each header defines a set of information about the array it is dedicated to attaching to. When used to
    /// read a FITS file where multiple headers (HDUs) are to be read, each scan of a header
    /// will increment an index in the underlying stream object attached to the FITSIO.FITSReader
    /// or FITSIO.FITSWriter class. When the header is being written, its object will parse through each
    /// card and write them to the underlying stream object.
    /// A header HDUs are typically read first to determine the type of data that follows it. From
    /// the contents of the keyword/value pairs of the cards in a header a FITS object can be defined
    /// and then the data array may be read or written for the HDU. The following is a short set of
    /// keywords which describe a minimal FITS array:
    /// <code>
    /// SIMPLE  =                    T / file does conform to FITS standard             
    /// BITPIX  =                  -64 / number of bits per data pixel                  
    /// NAXIS   =                    2 / number of data axes                            
    /// NAXIS1  =                    8 / length of data axis 1                          
    /// NAXIS2  =                    5 / length of data axis 2
    /// END
    /// </code>
    /// These are minimal cards that do communicate useful information. The SIMPLE card tells
    /// a program whether the HDU is one that is supported by the host program or not. In other words,
    /// is the HDU a simple one that the host program can handle or not. If the FITS file is one that is Simple, then
    /// this card can be found on the first 80 bytes of the file. If another kind, then it will be found on the eight byte
    /// of any collection of 2880 bytes subsequent of the file.
    /// BITPIX card defines the kind of binary data the array is made up of. It is related to the
    /// number of bytes per data unit as follows:
    /// 8 8-bit (pixel, 1 byte per pixel)
    /// 16 16-bit (2 bytes per pixel)
    /// -16 16-bit unsigned (2 bytes per pixel)
    /// 32 32-bit (4 bytes per pixel)
    /// -32 32-bit float (4 bytes per pixel)
    /// -64 64-bit float (8 bytes per pixel)
    /// The NAXIS card tells how many dimensions the array has. In this case we have a 2-dimensioned
    /// array.
    /// The NAXIS1 and NAXIS2 cards tell how many elements in each of the two dimensions.
    /// In other words, a two-dimensional array has rows and columns. NAXIS1 tells how many
    /// elements are in each row, NAXIS2 tells how many elements are in each column.
    /// </para>
    /// </summary>
    public class FITSHeader
    {
        public static readonly string[] mandatoryKeys = new string[]
        {
            "SIMPLE",
            "BITPIX",
            "NAXIS",
            "NAXIS1",
            "NAXIS2",
            "BSCALE",
            "BZERO"
        };
        private BitpixNums bitpix;

        private bool canClose = false;

        private int dataElements;

        private string firstKey = "SIMPLE";

        private List<FITSCard> hdu;

        private FITSReader rdr;

        private FITSWriter wtr;

        internal Stream stream;

        private long startOfHDU;

        private int wordLength;

        private int[] naxisArray;

        private bool valid;

        public class keySorter : System.Collections.IComparer
        {
            public int Compare(Object x, Object y)
            {
                FITSCard cardx = (FITSCard)x;
                FITSCard cardy = (FITSCard)y;
                return String.Compare(cardx.Key, cardy.Key);
            }

        }

        /// <summary>
        /// Constructor - creates an empty header
        /// </summary>
        public FITSHeader()
        {
            hdu = new List<FITSCard>();
        }

        /// <summary>
        /// Constructor - attaches a FITSReader to the class
        /// </summary>
        /// <param name="stream"></param>
        public FITSHeader(Stream stream)
            : this(new FITSReader(stream))
        {
        }

        /// <summary>
        /// Constructor - attaches a FITSReader to the class
        /// </summary>
        /// <param name="rdr"></param>
        public FITSHeader(FITSReader rdr)
        {
            this.rdr = rdr;
            this.stream = rdr.BaseStream;
            this.startOfHDU = rdr.BaseStream.Position;
            hdu = new List<FITSCard>();
        }

        /// <summary>
        /// Constructor - attaches a FITSWriter to the class
        /// </summary>
        /// <param name="wtr"></param>
        public FITSHeader(FITSWriter wtr)
        {
            this.wtr = wtr;
            this.stream = wtr.BaseStream;
            this.startOfHDU = wtr.BaseStream.Position;
            hdu = new List<FITSCard>();
        }

        /// <summary>
        /// Constructor - builds a header from a header built by another FITSCard unit.
        /// </summary>
        /// <param name="cards"></param>
        public FITSHeader(List<FITSCard> cards)
        {
            hdu = cards;
            valid = isValid(hdu);
        }

        /// <summary>
        /// Constructor - Builds a FITS Header.Header automatically has the first three Mandatory
        /// keywords, SIMPLE set true, bitpix, set
        /// to the required number of bits per pixel, and NAXIS, set to the number of data axes. The
        /// each of the array dimensions must be specified by adding a card.
        /// </summary>
        /// <param name="bitpix">bits per FITS element</param>
        /// <param name="naxis">array of dimensions</param>
        public FITSHeader(BitpixNums bitpix, int[] naxis)
        {
            hdu = new List<FITSCard>();
            Add("SIMPLE", true, "File created by 'Orion Imaging Tools'");
            Add("BITPIX", (int)bitpix, "Bits per data unit");
            Add("NAXIS", naxis.Length, "The number of data axes");
            for (int i = 0; i < naxis.Length; i++)
            {
                int dim = i + 1;
                Add("NAXIS" + dim.ToString(),
                    naxis[i],
                    "Length of data axis " + dim.ToString());
            }
        }

        /// <summary>
        /// Alternate constructor, manages a file that contains the header and data or just the header in a File. Character stream starts at the beginning of the file.
        /// Note: The file is an open file (locked) and must be closed when done with Close() command.
        /// If the filename does not include the full path, the path to the application will be used.
        /// </summary>
        /// <param name="strFilenameOrHeader">file name of the FITS File to open or a FITS header from a Memory Stream</param>

        public FITSHeader(string strFilenameOrHeader)
        {
            if (strFilenameOrHeader.Length >= 2880)
            {
                this.stream = new MemoryStream(Encoding.ASCII.GetBytes(strFilenameOrHeader));
                this.rdr = new FITSReader(stream);
                this.startOfHDU = 0;
                this.canClose = true;
            }
            else if (File.Exists(strFilenameOrHeader))
            {
                this.canClose = true;
                this.stream = new FileStream(strFilenameOrHeader, FileMode.Open, FileAccess.Read);
                this.rdr = new FITSReader(stream);
            }
            else
                throw new Exception("File does not exist");
            hdu = new List<FITSCard>();
        }

        /// <summary>
        /// Extract will create a Stream object to the file and read the header of the FITS File.
        /// </summary>
        /// <param name="filename">The file name of the FITS file to read its header.</param>
        /// <returns>Populated FITSHeader following extraction of header.</returns>
        public static FITSHeader extract(string filename)
        {
            using (FileStream stream = new FileStream(filename, FileMode.Open, FileAccess.Read))
            {
                FITSHeader hdu = new FITSHeader(stream);
                hdu.read();
                stream.Close();
                return hdu;
            }
        }

        /// <summary>
        /// CardStringTable provides a string array of the complete list of key/value pairs, each 80 columns wide.
        /// </summary>
        public string[] CardStringTable
        {
            get
            {
                string[] z = new string[hdu.Count];
                for (int i = 0; i < hdu.Count; i++)
                {
                    z[i] = hdu[i].ToString();
                }
                return z;
            }
        }

        /// <summary>
        /// DataElements provides the number of Elements in the data array defined by this header in the proceeding bytes of this header.
        /// </summary>
        public int DataElements
        {
            get { return dataElements; }
        }

        /// <summary>
        /// FirstKey is whatever the first key to this FITS HDU are. Typically "SIMPLE or "XTENSION".
        /// </summary>
        public string FirstKey
        {
            get { return firstKey; }
        }

        /// <summary>
        /// Cards provides the complete collection of FITS cards that define the HDU.
        /// </summary>
        public List<FITSCard> Cards
        {
            get { return hdu; }
        }

        /// <summary>
        /// WordLength is the length of each data element in bytes. The basic pieces of information here is that
        /// the element type are value from BitPix, and the number of bytes is value from abs(BitPix)>>3.
        /// </summary>
        public int WordLength
        {
            get { return wordLength; }
        }

        /// <summary>
        /// Good for writing new header, creates a new FITS card inserted to the HDU in their logical order.
        /// If a complete FITS header is about to be built, then a new object can be added with this call and the
        /// writing of the header will have a more organized layout to the card images.
        /// </summary>
        /// <param name="card">FITSCard to be added.</param>
        /// <returns>Index of card image inserted, good for removing or editing the card.</returns>
        public int Add(FITSCard card)
        {
            if (hdu.Count == 0)
            {
                hdu.Add(card);
                return 0;
            }
            int insNxt = -1;
            if (card.Key == "SIMPLE")
               insNxt = 0;
            else if (card.Key == "BITPIX")
               insNxt = 1;
            else if (card.Key == "NAXIS")
            {
               insNxt = 2;
               naxisArray = new int[(Int32)card.Value];
            }
            else if (card.Key == "NAXIS1")
            {
               naxisArray[0] = (Int32)card.Value;
               insNxt = 3;
            }
            else if (card.Key == "NAXIS2")
            {
               naxisArray[1] = (Int32)card.Value;
               insNxt = 4;
            }
            else if (card.Key == "NAXIS3")
            {
               naxisArray[2] = (Int32)card.Value;
               insNxt = 5;
            }
            if (insNxt < 0)
            {
               hdu.Add(card);
               return hdu.Count - 1;
            }
            else if (insNxt >= hdu.Count)
            {
               hdu.Add(card);
               return hdu.Count - 1;
            }
            else
            {
               hdu.Insert(insNxt, card);
               return insNxt;
            }
        }

        /// <summary>
        /// Good for writing new header, creates a new FITS card inserted to the HDU in their logical order.
        /// If a complete FITS header is about to be built, then a new object can be added with this call and the
        /// writing of the header will have a more organized layout to the card images.
        /// </summary>
        /// <param name="Key"></param>
        /// <param name="Value"></param>
        /// <param name="Comment"></param>
        /// <returns>Index of card image inserted, good for removing or editing the card.</returns>
        public int Add(string Key, object Value, string Comment)
        {
            if (!String.IsNullOrEmpty(Key) && Key != "COMMENT" && Key != "HISTORY")
            {
                if (IndexOf(Key) > -1)
                {
                    throw new Exception(Strings.key_does_ex.Replace("&K", Key));
                }
                if (Key == "BITPIX")
                    wordLength = Math.Abs((int)Value) >> 3;
                else if (Key == "NAXIS")
                    naxisArray = new int[(Int32)Value];
                else if (Key.StartsWith("NAXIS") && Key.Length > 5 && int.TryParse(Key.Substring(5), out int val) &&
                    val > 0 && val <= naxisArray.Length)
                    naxisArray[val - 1] = (Int32)Value;
            }
            if (Key == "END")
            {
                int edIndex = Add(new FITSCard(Key, string.Empty, string.Empty));
                valid = isValid(hdu);
                return edIndex;
            }
            else
            {
                return Add(new FITSCard(Key, Value, Comment));
            }
        }

        /// <summary>
        /// Provides the BitPix enumeration associated with the header
        /// </summary>
        public BitpixNums BITPIX
        {
            get { return this.bitpix; }
        }

        /// <summary>
        /// Close is used to terminate access to the disk based FITS file or stream attached to the header.
        /// </summary>
        public void Close()
        {
            if (canClose)
            {
                stream.Close();
            }
            canClose = false;
        }

        /// <summary>
        /// Determines whether the associated header contains CRPIX1, CRPIX2, CRVAL1, CRVAL2, CTYPE1, CTYPE2 and the
        /// CD1_1, CD1_2, CD2_1, CD2_2 cards to make the determination, that the header contains valid WCS info.
        /// </summary>
        /// <returns>True if the provided values for the minimum required WCS cards is present, false if any of them is missing</returns>
        public bool ContainsWCS()
        {
            return Exists(
                    new String[] { 
                        "CRVAL1",
                        "CRVAL2",
                        "CRPIX1",
                        "CRPIX2",
                        "CD1_1", "CD1_2", "CD2_1", "CD2_2",
                        "CTYPE1",
                        "CTYPE2"}
                );
        }

        public bool ContainsSIP()
        {
            return Exists(
                new String[] { "A_ORDER", "B_ORDER", "AP_ORDER", "BP_ORDER" }
                );
        }
        /// <summary>
        /// Determines whether the associated header contains OBJCTDEC and OBJCTRA to make the determination, that the header contains valid object info.
        /// </summary>
        /// <returns>True if the provided values for the minimum required target info cards is present, false if any of them is missing</returns>
        public bool ContainsTarget()
        {
            return Exists(
                    new String[] { "OBJCTDEC", "OBJCTRA" }
                );
        }
        /// <summary>
        /// Checks whether a card (FITS key/value pair) is a member of this header.
        /// </summary>
        /// <param name="key"></param>
        /// <returns></returns>
        public bool Exists(string key)
        {
            for (int i = 0; i < hdu.Count; i++)
            {
                if (hdu[i].Key == key)
                    return true;
            }
            return false;
        }

        /// <summary>
        /// Client passes in an array of keys to test whether all of them are members of the associated FITSHeader.
        /// </summary>
        /// <param name="keys"></param>
        /// <returns></returns>
        public bool Exists(params string[] keys)
        {
            foreach (string str in keys)
            {
                if (!Exists(str))
                {
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Returns the FITS Card unit associated with the provided key, if the key is a member of the associated FITS Header.
        /// </summary>
        /// <param name="key">The key associated with the card searched for.</param>
        /// <returns>The card with the key provided, if it exists here, null if otherwise.</returns>
        public FITSCard getCard(string key)
        {
            for (int i = 0; i < hdu.Count; i++)
            {
                if (hdu[i].Key == key)
                {
                    return hdu[i];
                }
            }
            return null;
        }

        
        public int[] NAXIS
        {
            get { return naxisArray; }
        }

        /// <summary>
        /// Whether the header was found to be a valid FITS header.
        /// </summary>
        public bool Valid
        {
            get { return valid; }
        }

        /// <summary>
        /// Provides the key/value pair as a boolean value.
        /// </summary>
        /// <param name="key">The key keyword that has a boolean value.</param>
        /// <returns>Value of the key/value pair.</returns>
        public bool getBoolean(string key)
        {
            return getBoolean(key, hdu);
        }

        /// <summary>
        ///  Provides the key/value pair as a boolean value.
        /// </summary>
        /// <param name="key">The key keyword that has a boolean value.</param>
        /// <param name="hduList">A provided FITS Header collection.</param>
        /// <returns>Value of the key/value pair.</returns>
        public bool getBoolean(string key, List<FITSCard> hduList)
        {
            object val = getValue(key, hduList);
            if (val == null)
            {
                return false;
            }
            return (bool)val;
        }

        public Object getComplex(string key)
        {
            return getComplex(key, hdu);
        }

        public Object getComplex(string key, List<FITSCard> hduList)
        {
            return getValue(key, hduList);
        }

        public double getDouble(string key)
        {
            return getDouble(key, hdu);
        }
        public double getDouble(string key, List<FITSCard> hduList)
        {
            object val = getValue(key, hduList);
            if (val.GetType() == typeof(double))
                return (double)val;
            else
                return (double)Convert.ChangeType(val, typeof(double));
        }
        public int getInteger(string key)
        {
            return getInteger(key, hdu);
        }
        public int getInteger(string key, List<FITSCard> hduList)
        {
            object val = getValue(key, hduList);
            if (val.GetType() == typeof(int))
                return (int)val;
            else
                return (int)Convert.ChangeType(val, typeof(int));
        }
        public string getString(string key)
        {
            return getString(key, hdu);
        }
        public string getString(string key, List<FITSCard> hduList)
        {
            return (string) getValue(key, hduList);
        }
        public Object getValue(string key)
        {
            return getValue(key, hdu);
        }
        /// <summary>
        /// Provides the value of the card selected by key (name or label of the value sought),
        /// from the specified list of FITS cards representing the associated header or any other header.
        /// </summary>
        /// <param name="key">Keyword of the value desired.</param>
        /// <param name="hduList">List of FITS cards (header) to search for the value.</param>
        /// <returns>Value of the query, null is returned if key is not found.</returns>
        private Object getValue(string key, List<FITSCard> hduList)
        {
            int ix = IndexOf(key, hduList);
            if (ix > -1)
            {
                return hduList[ix].Value;
            }
            return null;
        }

        /// <summary>
        /// Returns the position where a card (provided as a key) is located in the current FITS header.
        /// </summary>
        /// <param name="key">Identifier for card to locate.</param>
        /// <returns>Just as its named, returns the index to the location in the FITS header.</returns>
        public int IndexOf(String key)
        {
            for (int i = 0; i < hdu.Count; i++)
            {
                if (hdu[i].Key == key)
                {
                    return i;
                }
            }
            return -1;
        }
        /// <summary>
        /// Returns the position where a card (provided as a key) is located in the current FITS header.
        /// </summary>
        /// <param name="key">Identifier for card to locate.</param>
        /// <param name="hdu">Header to search in.</param>
        /// <returns>Just as its named, returns the index to the location in the FITS header.</returns>
        private int IndexOf(string key, List<FITSCard> hdu)
        {
            for (int i = 0; i < hdu.Count; i++)
            {
                if (hdu[i].Key == key)
                {
                    return i;
                }
            }
            return -1;
        }

        /// <summary>
        /// Inserts a card into the FITSHeader, replacing any card with the same key. If the header has an END card,
        /// it is kept at the end of the header.
        /// </summary>
        /// <param name="card"></param>
        /// <returns></returns>
        public int Insert(FITSCard card)
        {
            if (hdu.Count == 0)
                return Add(card);
            int endIx = IndexOf("END"); // End index
            if (endIx > -1)
            {
                RemoveAt(endIx);
            }
            if (Exists(card.Key))
            {
                RemoveKey(card.Key);
            }
            int ix1 = Add(card);
            if (endIx > -1 && card.Key != "END")
            {
                Add("END", null, null);
            }
            return ix1;
        }
        /// <summary>
        /// Inserts a card into the FITSHeader, replacing any card with the same key. If the header has an END card,
        /// it is kept at the end of the header.
        /// </summary>
        /// <param name="key"></param>
        /// <param name="value"></param>
        /// <param name="comment"></param>
        /// <returns></returns>
        public int Insert(string key, object value, string comment)
        {
            return Insert(new FITSCard(key, value, comment));
        }
        /// <summary>
        /// Removes the card with the provided key, if present.
        /// </summary>
        /// <param name="key"></param>
        public void RemoveKey(string key)
        {
            int kIndex = IndexOf(key,hdu);
            if (kIndex > -1)
            {
                RemoveAt(kIndex);
            }
        }

        /// <summary>
        /// Remove a certain card with the provided index.
        /// </summary>
        /// <param name="index">Card's position in the current FITSHeader</param>
        public void RemoveAt(int index)
        {
            hdu.RemoveAt(index);
        }

        /// <summary>
        /// Perform a FITS Read operation from the attached FITSReader of this FITSHeader.
        /// If the read header is not valid (bad SIMPLE, XTENSION, or BITPIX) header is considered invalid and an exception thrown.
        /// </summary>
        /// <exception>Exception thrown if the header is invalid</exception>
        public void read()
        {
            hdu = readHDU(rdr);
            if (!valid)
            {
                throw new Exception(Strings.invalid_h);
            }
        }

        /// <summary>
        /// Read opens its own FITSReader for the specified stream and reads the header.
        /// </summary>
        /// <param name="stream">Stream to read from.</param>
        public void read(Stream stream)
        {
            this.stream = stream;
            this.startOfHDU = stream.Position;
            rdr = new FITSReader(stream);
            hdu = readHDU(rdr);
            if (!valid)
            {
                throw new Exception(Strings.invalid_h);
            }
        }

        /// <summary>
        /// Read performs a FITS Read operation of the header from the current position of the provided FITS Reader.
        /// </summary>
        /// <param name="rdr">The FITSReader of the associated stream to read the HDU from.</param>

        public void read(FITSReader rdr)
        {
            this.stream = rdr.BaseStream;
            this.startOfHDU = stream.Position;
            this.rdr = rdr;
            hdu = readHDU(rdr);
            if (!valid)
            {
                throw new Exception(Strings.invalid_h);
            }
        }
        public long Seek(FITSStreamSeek seekTo)
        {
            int hdrLength = CardStringTable.Length;
            if (hdrLength % 36 != 0)
                hdrLength = ((hdrLength + 35) / 36) * 36;
            if (stream == null)
            {
                throw new Exception(Strings.no_rw);
            }
            switch (seekTo)
            {
                case FITSStreamSeek.Extension:
                    long ix = startOfHDU + hdrLength * 80; // pos after last card in FITS Header
                    ix += (long)dataElements * wordLength; // position after end of card image
                    long additive = 0;
                    if (ix % 2880 > 0)
                        additive = 2880 - (ix % 2880);
                    ix += additive; // pos to the end of the zero filling, which completes the current "extension"

                    if (ix > stream.Length)
                    {
                        throw new Exception(Strings.seek_err);
                    }
                    stream.Position = ix;
                    break;
                case FITSStreamSeek.FileStart:
                    stream.Position = 0;
                    break;
                case FITSStreamSeek.ToData:
                    ix = startOfHDU + hdrLength * 80;
                    if (ix > stream.Length)
                    {
                        throw new Exception(Strings.seek_err);
                    }
                    stream.Position = ix;
                    break;
                case FITSStreamSeek.ToHeader:
                    stream.Position = startOfHDU;
                    break;
            }
            return stream.Position;
        }

        /// <summary>
        /// Modifies the comment past the / in a card.
        /// </summary>
        /// <param name="key">The Key keyword to the Comment to change.</param>
        /// <param name="comment">The value for the comment, must be a legal value - text, etc.</param>
        public void setComment(string key, string comment)
        {
            if (Exists(key))
            {
                foreach (FITSCard card in hdu)
                {
                    if (card.Key == key)
                    {
                        card.setComment(comment);
                        return;
                    }
                }
            }
            else
            {
                throw new Exception(Strings.key_not_ex + key);
            }
        }

        /// <summary>
        /// Modifies the value of a card with the associated Key to the Value provided.
        /// </summary>
        /// <param name="key">Key of the FITS Card to change.</param>
        /// <param name="value">Value to give the card.</param>
        public void setValue(string key, Object value)
        {
            if (Exists(key))
            {
                if (key == "END")
                {
                    return;
                }
                foreach (FITSCard card in hdu)
                {
                    if (card.Key == key)
                    {
                        card.setValue(value);
                        if (key == "BITPIX")
                            this.wordLength = Math.Abs((int)value) >> 3;
                        else if (key == "NAXIS")
                            this.naxisArray = new int[(int)value];
                        else if (key.StartsWith("NAXIS") && key.Length > 5 && int.TryParse(card.Key.Substring(5),out int val) &&
                            val > 0 && val <= naxisArray.Length)
                            this.naxisArray[val - 1] = (int)card.Value;
                        return;
                    }
                }
            }
            else
            {
                throw new Exception(Strings.key_not_ex + key);
            }
        }


        /// <summary>
        /// Write performs a FITS Write operation of the HDU from the current posion of the provided FITS Writer.
        /// If the BITPIX, NAXIS, NAXIS1(?), NAXIS2(?) are not present, the current header is not valid and the HDU is not written,
        /// an exception is thrown.
        /// </summary>
        /// <exception>Exception thrown if BITPIX, NAXIS are not present, NAXIS1 and NAXIS2 if NAXIS > 0</exception>
        public void write()
        {
            valid = isValid(hdu);
            if (valid)
            {
                wtr.writeHDU(hdu);
            }
            else
            {
                throw new Exception("Invalid header, header not written");
            }
        }

        /// <summary>
        /// Write writes the HDU to the provided stream. This is the most general write operation to save a memory based header.
        /// </summary>
        /// <param name="stream">Provided stream to write to.</param>
        public void write(Stream stream)
        {
            this.stream = stream;
            wtr = new FITSWriter(stream);
            write();
        }

        /// <summary>
        /// Write writes the HDU to the provided stream, recommended for writing out an in memory header to a series of FITS headers in a FITS file.
        /// </summary>
        /// <param name="wtr">Provided FITSWriter to write to.</param>
        public void write(FITSWriter wtr)
        {
            this.wtr = wtr;
            this.stream = wtr.BaseStream;
            write();
        }

        public FITSHeader getExtension()
        {
            Seek(FITSStreamSeek.Extension);
            if (stream.Position == stream.Length)
                return new FITSHeader();
            else
            {
                FITSHeader xtHdr = new FITSHeader(rdr);
                xtHdr.firstKey = "XTENSION";
                xtHdr.read();
                return xtHdr;
            }
        }

        #region private methods

        private List<FITSCard> readHDU(FITSReader rdr)
        {
            if (rdr == null)
            {
                throw new Exception(Strings.no_reader);
            }
            long strt = rdr.BaseStream.Position;
            bool isEnd = false;
            int ix = 0;
            List<FITSCard> hduCards = new List<FITSCard>();
            while (!isEnd)
            {
                FITSCard card = new FITSCard(rdr.readCard());
                hduCards.Add(card);
                ix++;
                isEnd = card.IsEnd;
            }
            if (ix % 36 != 0)
                ix = ((ix + 35) / 36) * 36;
            long np = strt + ix * 80;
            if (rdr.BaseStream.Length >= np) // a header-only stream may end before the padded block boundary
                rdr.BaseStream.Position = np;   // Set the stream ready to read data forward
            valid = IndexOf(firstKey, hduCards) == 0; // test for end of file conditions
            dataElements = 0;
            valid = valid && isValid(hduCards);
            applyOrderNumbers(hduCards);
            return hduCards;
        }

        /// <summary>
        /// Checks the signal cards within the provided header to determine whether the header contains the requirements for a valid FITS header.
        /// </summary>
        /// <param name="hduList"></param>
        /// <returns></returns>
        private bool isValid(List<FITSCard> hduList)
        {
            bool vhdr = IndexOf("SIMPLE", hduList) * IndexOf("XTENSION", hduList) == 0;
            if (vhdr)
            {
                vhdr = IndexOf("BITPIX", hduList) == 1;
                if (vhdr)
                {
                    bitpix = (BitpixNums)getInteger("BITPIX", hduList);
                    wordLength = Math.Abs((int)bitpix) >> 3;
                    vhdr = IndexOf("NAXIS", hduList) == 2;
                    if (vhdr)
                    {
                        int nd = getInteger("NAXIS", hduList); // Number of dims
                        vhdr = nd >= 0 && nd <= hduList.Count;
                        if (vhdr)
                            naxisArray = new int[nd];
                        if (vhdr && nd > 0)
                        {
                            dataElements = 1;
                            for (int dx = 0; dx < nd; dx++)
                            {
                                string axStr = "NAXIS" + (dx + 1).ToString();
                                if (IndexOf(axStr, hduList) == dx + 3)
                                {
                                    int axVal = getInteger(axStr, hduList);
                                    if (axVal < 0 || (long)dataElements * axVal > int.MaxValue)
                                    {
                                        vhdr = false;
                                    }
                                    else
                                    {
                                        dataElements *= axVal;
                                        naxisArray[dx] = axVal;
                                    }
                                }
                                else
                                {
                                    vhdr = false;
                                }
                            }
                            vhdr = vhdr && (IndexOf("END", hduList) == hduList.Count - 1);
                        }
                    }
                }
            }
            return vhdr;
        }

        /// <summary>
        /// Provides a sorted copy of the header.
        /// </summary>
        /// <returns>sorted copy</returns>
        public FITSHeader sorted()
        {
            FITSCard[] cards = new FITSCard[Cards.Count];
            for (int i = 0; i < Cards.Count; i++)
            {
                cards[i] = Cards[i].Clone();
            }
            System.Array.Sort(cards, new keySorter());
            FITSHeader fhd = new FITSHeader();
            foreach (FITSCard card in cards)
            {
                fhd.Add(card);
            }
            return fhd;
        }

        private void applyOrderNumbers(List<FITSCard> hdu)
        {
            int unknowns = mandatoryKeys.Length;
            foreach (FITSCard card in hdu)
            {
                int ordNum = orderOf(card.Key);
                if (ordNum > -1)
                {
                    card.Order = ordNum;
                }
                else if (card.Key == "END")
                {
                    card.Order = int.MaxValue;
                    unknowns++;
                }
                else {
                    card.Order = unknowns;
                    unknowns++;
                }
            }
        }
        private int orderOf(string key)
        {
            return System.Array.IndexOf(mandatoryKeys, key);
        }

        #endregion
    }
}
