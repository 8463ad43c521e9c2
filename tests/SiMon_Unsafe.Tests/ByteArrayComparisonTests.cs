/*
 * Checks UnsafeLongByteComparison on ten bytes: copies match, while a changed early byte, a
 * changed last byte or a shorter array must not.
 */
using SiMon_Unsafe;
using Xunit;

public class ByteArrayComparisonTests
{
    [Fact]
    public void ComparesWholeWordsAndTheTail()
    {
        var a = new byte[] { 1, 2, 3, 4, 5, 6, 7, 8, 9, 10 };
        Assert.True(ByteArrayComparison.UnsafeLongByteComparison(a, (byte[])a.Clone()));
        var inWord = (byte[])a.Clone(); inWord[3] = 0;
        // Byte 3 lies within the first eight bytes, and byte 9 lies beyond them.
        var inTail = (byte[])a.Clone(); inTail[9] = 0;
        Assert.False(ByteArrayComparison.UnsafeLongByteComparison(a, inWord));
        Assert.False(ByteArrayComparison.UnsafeLongByteComparison(a, inTail));
        Assert.False(ByteArrayComparison.UnsafeLongByteComparison(a, new byte[9]));
    }
}
