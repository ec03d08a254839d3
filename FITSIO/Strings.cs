/*
 * Holds the fixed message texts and the file-extension list for the FITS reading and writing code;
 * FITSReader throws read_error whenever a read fills fewer bytes than it requested.
 */
namespace FITSIO
{
    public class Strings
    {
        public const string read_error = "Error reading FITS, unexpected end of file";
        public const string key_not_ex = "Key does not exist: ";
        public const string key_does_ex = "Key &K does already exist: ";
        public const string key_inval_pos = "Key &K is at invalid position: ";
        public const string no_reader = "Header has no reader attached";
        public const string no_rw = "Header has no reader or writer attached";
        public const string seek_err = "Seek position is beyond the length of the stream";
        public const string create_msg = "File created by 'Northwind Sky Tools'";
        public const string invalid_h = "Invalid header";

        /// <summary>
        /// Returns all three extensions as one string, separated by semicolons, each starting with
        /// a dot.
        /// </summary>
        public static string fileExtensions
        {
            get
            {
                return ".fit;.fits;.fts";
            }
        }

    }
}
