using System.Linq;
using System.Runtime.CompilerServices;

namespace FITSIO
{
    /// <summary>
    /// FITS data shares the same type: IEEE 32-bit or 64-bit floating point, 32-bit or 16-bit
    /// integer, or 8-bit character/logical.
    /// </summary>
    public class FITShelper
    {
        /// <summary>
        /// Method for swapping byte data from big endian (byte data from FITS-file) to little endian
        /// (byte data in memory) or vice versa. Since the same algorithm is used no matter what swapping
        /// workflow, it is possible to use SwapEndian for both purposes.
        /// </summary>
        /// <param name="data">Data array in question to perform byte swapping</param>
        /// <param name="wordLen">Length of each word stored in data</param>
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public static unsafe void SwapEndian(byte[] data, int wordLen)
        {
            if (wordLen == 2) // 16-bit data
            {
                int cnt = data.Length / 2;
                fixed (byte* ptr = data)
                {
                    byte* bptr = ptr;
                    while (cnt-- > 0)
                    {
                        byte tmp = *bptr;
                        bptr++;
                        *(bptr - 1) = *bptr;
                        *bptr = tmp;
                        bptr++;
                    }
                }
                return;
            }
            else if (wordLen == 4)  // 32-bit data
            {
                int cnt = data.Length / 4;
                fixed (byte* ptr = data)
                {
                    byte* bptr = ptr;
                    while (cnt-- > 0)
                    {
                        byte tmp1 = *bptr++;
                        byte tmp2 = *bptr;
                        *bptr = *(bptr + 1);
                        bptr++;
                        *bptr = tmp2;
                        bptr++;
                        *(bptr - 3) = *bptr;
                        *bptr = tmp1;
                        bptr++;
                    }
                }
                return;
            }
            else if (wordLen == 8)  // 64-bit data
            {
                int cnt = data.Length / 8;
                fixed (byte* ptr = data)
                {
                    byte* bptr = ptr;
                    while (cnt-- > 0)
                    {
                        byte tmp1 = *bptr++;
                        byte tmp2 = *bptr++;
                        byte tmp3 = *bptr++;
                        byte tmp4 = *bptr;

                        *bptr = *(bptr + 1);
                        bptr++;
                        *bptr = tmp4;
                        bptr++;
                        *(bptr - 3) = *bptr;
                        *bptr = tmp3;
                        bptr++;
                        *(bptr - 5) = *bptr;
                        *bptr = tmp2;
                        bptr++;
                        *(bptr - 7) = *bptr;
                        *bptr = tmp1;
                        bptr++;
                    }
                }
                return;
            }
        }
    }
}
