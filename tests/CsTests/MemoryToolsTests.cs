/*
 * Checks that MemCmp, MemCmpZero and Zeroize act on exactly count bytes from offset in a 200-byte
 * buffer, across three offset and count cases. Each test changes one byte inside the range and
 * expects a mismatch, and changes bytes just outside the range and expects no effect.
 */
using Win32;
using Xunit;

public class MemoryToolsTests
{
    // Long enough for an unaligned head, whole 32-byte blocks and a tail at every offset used.
    const int Length = 200;

    [Theory]
    [InlineData(0, Length)]
    [InlineData(3, 150)]
    [InlineData(7, 70)]
    public void MemCmp(int offset, int count)
    {
        byte[] a = Pattern(), b = Pattern();
        Assert.True(MemoryTools.MemCmp(a, b, count, offset));
        // Changing the first, a middle and the last byte catches a range cut short at either end;
        // for offset 7 and count 70 these are bytes 7, 47 and 76.
        foreach (int at in new[] { offset, offset + 40, offset + count - 1 })
        {
            b = Pattern();
            b[at] ^= 0xFF;
            Assert.False(MemoryTools.MemCmp(a, b, count, offset));
        }
        // Bytes outside the range do not count.
        b = Pattern();
        if (offset > 0) b[offset - 1] ^= 0xFF;
        if (offset + count < Length) b[offset + count] ^= 0xFF;
        Assert.True(MemoryTools.MemCmp(a, b, count, offset));
    }

    [Theory]
    [InlineData(0, Length)]
    [InlineData(3, 150)]
    [InlineData(7, 70)]
    public void MemCmpZeroAndZeroize(int offset, int count)
    {
        byte[] a = Pattern();
        Assert.False(MemoryTools.MemCmpZero(a, count, offset));
        MemoryTools.Zeroize(a, count, offset);
        Assert.True(MemoryTools.MemCmpZero(a, count, offset));
        for (int i = 0; i < Length; i++)
        {
            Assert.Equal(i >= offset && i < offset + count ? 0 : Pattern()[i], a[i]);
        }
        foreach (int at in new[] { offset + 1, offset + 40, offset + count - 1 })
        {
            byte[] z = new byte[Length];
            z[at] = 1;
            Assert.False(MemoryTools.MemCmpZero(z, count, offset));
        }
    }

    static byte[] Pattern()
    {
        var bytes = new byte[Length];
        // The value wraps modulo 256, so index 73 holds 0 (73*7+1 = 512), but every tested range
        // also holds nonzero bytes, so MemCmpZero starts out false.
        for (int i = 0; i < Length; i++) bytes[i] = (byte)(i * 7 + 1);
        return bytes;
    }
}
