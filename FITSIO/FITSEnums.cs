namespace FITSIO
{
    public enum KeyTypes
    {
        Nothing = 0,
        KeyValue = 1,
        Comment = 2,
        History = 3,
        End = 4
    }

    public enum FITSStreamSeek
    {
        FileStart = 0, // Start at beginning of file
        ToHeader = 1,  // Seek up to a header position
        ToData = 2,     // Seek up to a data position
        Extension = 3  // Go to the end of the current extension 
                        // so that a new extension may be started
    }

    public enum BitpixNums
    {
        BITPIX_BYTE = 8,
        BITPIX_SHORT = 16,
        BITPIX_INT = 32,
        BITPIX_FLOAT = -32,
        BITPIX_LONG = 64,
        BITPIX_DOUBLE = -64
    }

}
