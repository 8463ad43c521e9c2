/*
 * Tests two byte arrays for equal content by pointer reads: the same reference, including both
 * null, is equal; one null or different lengths is unequal.
 */
namespace SiMon_Unsafe
{
    public static class ByteArrayComparison
    {
        /// <summary>Compares two byte arrays eight bytes at a time.</summary>
        public static unsafe bool UnsafeLongByteComparison(byte[] a1, byte[] a2)
        {
            if (a1 == a2) return true;
            if (a1 == null || a2 == null || a1.Length != a2.Length) return false;
            fixed (byte* p1 = a1, p2 = a2)
            {
                byte* x1 = p1, x2 = p2;
                int l = a1.Length;
                // Compares l/8 eight-byte words; for 19 bytes two words cover 16 bytes and the
                // tail loop checks the last 3 one by one.
                for (int i = 0; i < l / 8; i++, x1 += 8, x2 += 8)
                    if (*((long*)x1) != *((long*)x2)) return false;
                for (int i = 0; i < l % 8; i++, x1++, x2++)
                    if (*x1 != *x2) return false;
                return true;
            }
        }
    }
}
