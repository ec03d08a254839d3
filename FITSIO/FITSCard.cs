using System;
using System.Linq;
using System.Globalization;

namespace FITSIO
{
    /// <summary>
    /// <para>FITSCard class performs the task of reading and writing standard FITS formatted cards. A FITS
    /// header consists of a collection of card images. Each card contains information pertaining
    /// to the data, but does not reference the data. A card image is an 80 byte string that encodes
    /// an identifier keyword, a value with associated keyword, and a comment about the keyword
    /// and associated value. Keywords are left justified in the first 8 bytes of the card, followed
    /// by an equal sign in the next byte (column 9). Values, when present, are encoded in a fixed
    /// format or free format field starting in or before byte 11 of the card. Comments may begin
    /// anywhere after the value field or starting in the next available byte when the value field is
    /// not present. Card images without a keyword have byte 9 set to the space character. Older
    /// FITS documents made the use of the equal sign optional if there was no value field for the
    /// card; some older FITS files may still not have the equal sign.
    /// Card images containing continuation values or COMMENT and HISTORY keywords may extend
    /// beyond byte 9, depending on the keyword, and hence have no value. Also, keywords COMMENT,
    /// HISTORY, and undefined keywords may contain values in columns 9 - 80, making them
    /// equivalent to comment-style keywords.
    /// Secondly, FITSCard categorizes the FITS key/values. Each entry in the header is categorized
    /// as being one of eight Types: KeyValue, Comment, History, Continue, Hierarch, Tag, End, or Empty.</para>
    /// <para>Card images are combined to make headers. Each header contains information ultimately used
    /// to retrieve a portion of the data array that follows. Header information contains the structure
    /// of the data array (dimensions of the data as well as type of data), how to position the data
    /// array within the overall grouping of data arrays, unique identifying information, world
    /// coordinate system translation data, and other FITS array information. Key/value cards are
    /// used throughout the header(s) for this purpose. Identifying keywords are predefined, making
    /// content deciphering of FITS headers possible.
    /// A minimal header to read a FITS Image consists of:</para>
    /// <para>SIMPLE</para>
    /// <para>BITPIX</para>
    /// <para>NAXIS</para>
    /// <para>NAXIS1</para>
    /// <para>NAXIS2</para>
    /// <para>and may end with</para>
    /// <para>END</para>
    /// <para>[information cards before the END card in any order]</para>
    /// </summary>
    public class FITSCard
    {
        public FITSCard Clone()
        {
            return (FITSCard)this.MemberwiseClone();
        }
        /// <summary>
        /// Provides the string value contained in the comment portion of the card.
        /// </summary>
        public string Comment
        {
            get { return this.comment; }
        }

        /// <summary>
        /// whether this is the end of the header or not
        /// </summary>
        public bool IsEnd
        {
            get { return key == "END"; }
        }

        /// <summary>
        /// Provides the key of the FITSCard. 
        /// </summary>
        public string Key
        {
            get { return key; }
        }

        private string key;

        private int order;

        public int Order
        {
            get { return order; }
            set { this.order = value; }
        }
        /// <summary>
        /// Provides the type of the FITSCard.
        /// </summary>
        public KeyTypes type
        {
            get { return type_; }
        }

        private KeyTypes type_;

        /// <summary>
        /// Provides the object value of a "VALUE" type card.
        /// </summary>
        public object Value
        {
            get { return this.value; }
        }

        private object value;

        string comment;

        private int toInteger(object value)
        {
            object retVal = value;
            if (value.GetType() == typeof(string))
            {
                retVal = Convert.ChangeType(value, typeof(int));
            }
            return (int)retVal;
        }

        /// <summary>
        /// Constructor - build a (new) key/value pair
        /// </summary>
        /// <param name="key">packed between the first 8 characters of the card</param>
        /// <param name="value">parsed to unpacking type of its definition</param>
        /// <param name="comment">follows the key value with a "/" divider</param>
        public FITSCard(string key, object value, string comment)
        {
            this.key = key;

            if ("BITPIX NAXIS NAXIS1 NAXIS2 NAXIS3".Split(' ').Contains(key))
            {
                this.value = toInteger(value);
            }
            else if (value.GetType() == typeof(string))
            {
                string val = (string)value;
                val = val.Trim(new char[] { '\'' });
                val = val.Trim();
                this.value = val;
            }
            else
            {
                this.value = value;
            }
            this.comment = comment;
        }

        /// <summary>
        /// Constructor - to read a FITS formatted card
        /// </summary>
        /// <param name="card">80 bytes of a FITS formatted card image</param>
        public FITSCard(string card)
        {
            string hdrCard = card;
            if (hdrCard.Length < 8)
            {
                hdrCard = hdrCard.PadRight(8);
            }
            this.key = hdrCard.Substring(0, 8).Trim();
            if (key == String.Empty)
            {
                this.comment = hdrCard.Trim();
                type_ = KeyTypes.Comment;
                return;
            }
            if (key == "COMMENT")
            {
                this.comment = hdrCard.Substring(7).Trim();
                type_ = KeyTypes.Comment;
                return;
            }
            if (key == "HISTORY")
            {
                this.comment = hdrCard.Substring(7).Trim();
                type_ = KeyTypes.History;
                return;
            }
            if (key == "END")
            {
                type_ = KeyTypes.End;
                return;
            }
            string equal = hdrCard.Substring(8, 1);
            if (equal == "=")
            {
                string sval;
                this.type_ = KeyTypes.KeyValue;
                sval = hdrCard.Substring(10);
                if (sval.StartsWith("'"))
                {
                    int eo = eoString(sval);
                    if (eo > 1)
                    {
                        value = sval.Substring(1, eo - 1).Replace("''", "'").TrimEnd();
                        if (eo < 79)
                        {
                            sval = sval.Substring(eo + 1).Trim();
                        }
                        else
                        {
                            sval = string.Empty;
                        }
                    }
                    else
                    {
                        value = string.Empty;
                        sval = string.Empty;
                    }

                }
                else
                {
                    int ixSlash = sval.IndexOf("/");
                    if (ixSlash < 0 || ixSlash > 20) ixSlash = 20;
                    string val = sval.Substring(0, ixSlash).Trim();
                    if (val == "T" || val == "F")
                    {
                        value = val == "T";
                    }
                    else if (val.Contains("."))
                    {
                        double dVal;
                        if (double.TryParse(val.Replace('D', 'E'), NumberStyles.Float, CultureInfo.InvariantCulture, out dVal))
                            value = dVal;
                        else
                            value = val;
                    }
                    else
                    {
                        int iVal;
                        if (int.TryParse(val, out iVal))
                        {
                            value = iVal;
                        }
                        else
                        {
                            value = val;
                        }
                    }
                    sval = sval.Substring(ixSlash);
                }
                if (!String.IsNullOrEmpty(sval))
                {
                    int ixComment = sval.IndexOf("/");
                    if (ixComment > -1 && ixComment < 79)
                    {
                        comment = sval.Substring(ixComment + 1).Trim();
                    }
                }
            }
        }

        /// <summary>
        /// Locate the end of an encoded string value with an embedded ' quote
        /// the next non-' terminates the string value.
        /// </summary>
        /// <param name="card"></param>
        /// <returns></returns>
        private int eoString(string card)
        {
            int ib = 1;
            int irC;
            while (true)
            {
                if (ib > card.Length - 2) return -1;
                irC = card.IndexOf("'", ib);
                if (irC < 0) return -1;
                int irCC = card.IndexOf("''", ib);
                if (irCC <= -1) break;
                if (irC < irCC) return irC;
                ib = irCC + 2;
            }
            if (irC > -1) return irC;
            return card.Length - 1;
        }

        /// <summary>
        /// Sets the comment content of the FITSCard.
        /// </summary>
        /// <param name="comment"></param>
        public void setComment(string comment)
        {
            this.comment = comment;
        }

        /// <summary>
        /// Sets the value content of the FITSCard.
        /// </summary>
        /// <param name="value"></param>
        public void setValue(object value)
        {
            this.value = value;
        }

        /// <summary>
        /// ToString provides the string of the card in FITS format.
        /// </summary>
        /// <returns></returns>
        public override string ToString()
        {
            string card = key.PadRight(8);
            if (String.IsNullOrEmpty(key))
            {
                if (comment != null)
                    card += comment;
            }
            else if (key == "COMMENT")
            {
                if (comment != null)
                    card += comment;
            }
            else if (key == "HISTORY")
            {
                if (comment != null)
                    card += comment;
            }
            else if (!IsEnd)
            {
                card = card + "= " + this.ValueString;
                if (comment != null)
                    card = card + " / " + comment;
            }
            if (card.Length < 80)
            {
                card = card.PadRight(80);
            }
            else if (card.Length > 80)
            {
                card = card.Substring(0, 80);
            }
            else
            {
                card = card.PadRight(80);
            }
            return card;
        }

        /// <summary>
        /// ValueString provides a conversion of the value of the FITS card to it's FITS representation.
        /// </summary>
        /// <returns>String value of the FITS card in FITS format</returns>
        public string ValueString
        {
            get
            {
                try
                {
                    string strVal = string.Empty;
                    if (value == null)
                    {
                        strVal = "''";
                        return strVal;
                    }
                    if (value.GetType() == typeof(double))
                    {
                        string ss = ((double)value).ToString(CultureInfo.CreateSpecificCulture("en-US"));
                        if (ss.Length > 8)
                        {
                            ss = ((double)value).ToString("R", CultureInfo.CreateSpecificCulture("en-US"));
                        }
                        if (!ss.Contains("."))
                        {
                            ss = ss.Contains("E") ? ss.Replace("E", ".0E") : ss + ".0";
                        }
                        strVal = ss.PadLeft(20);
                    }
                    else if (value.GetType() == typeof(int))
                    {
                        strVal = ((int)value).ToString().PadLeft(20);
                    }
                    else if (value.GetType() == typeof(bool))
                    {
                        strVal = ((bool)value).ToString().Substring(0, 1).PadLeft(20);
                    }
                    else if (value.GetType() == typeof(string))
                    {
                        strVal = "'" + (string)value + "'";
                    }
                    if (strVal.Length < 20)
                    {
                        strVal = strVal.PadRight(20);
                    }
                    return strVal;
                }
                catch
                {
                    throw new Exception("Card value conversion error " + key + ", type " + value.GetType().ToString());
                }
            }
        }
    }
}
