/*
 * Each overload pins a managed array with fixed, so its address cannot move during the copy, and
 * hands that address with a byte count to the pointer-based UnsafeCopy.
 */
using System;

namespace nsCapture
{
    public partial class Graphics
    {
        #region Array Unsafe Copy
        // Each copies the whole array in one move through UnsafeCopy(IntPtr, IntPtr, int).
        static unsafe void UnsafeCopy(stARGB[,] SRC, IntPtr DST)
        {
            fixed (stARGB* sp = SRC)
            {
                // The count is in bytes, so a 2 by 3 array copies 6 * sizeof(stARGB) bytes.
                UnsafeCopy((IntPtr)sp, DST, SRC.Length * sizeof(stARGB));
            }
        }
        static unsafe void UnsafeCopy(IntPtr SRC, ref stARGB[,] DST)
        {
            fixed (stARGB* dp = DST)
            {
                UnsafeCopy(SRC, (IntPtr)dp, DST.Length * sizeof(stARGB));
            }
        }
        static unsafe void UnsafeCopy(byte[,] SRC, byte[,] DST)
        {
            fixed (byte* sp = SRC, dp = DST)
            {
                // The count comes from SRC alone, so DST needs at least as many elements.
                UnsafeCopy((IntPtr)sp, (IntPtr)dp, SRC.Length);
            }
        }
        #endregion
    }
}
