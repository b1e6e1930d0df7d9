/*
 * Compares, zero-tests and clears byte ranges of managed arrays through pinned pointers, and
 * declares one kernel32 import for disk free-space figures. Each range routine takes a length n
 * and a start offset j. It handles single bytes from the front until the address is 32-aligned,
 * then single bytes from the back until the end address is aligned. It covers what remains in
 * passes of four 8-byte words.
 */
using System.Runtime.InteropServices;

namespace Win32
{
public class MemoryTools
{
    /// <summary>
    /// SetLastError lets callers read the Win32 error code with Marshal.GetLastWin32Error after a
    /// false return.
    /// </summary>
    [DllImport("kernel32.dll", SetLastError = true)]
    public static extern bool GetDiskFreeSpace(string lpRootPathName, out uint lpSectorsPerCluster, out uint lpBytesPerSector, out uint lpNumberOfFreeClusters, out uint lpTotalNumberOfClusters);

    /// <summary>
    /// Returns false at once when the bytes at j differ, so j must be a valid index in both arrays
    /// even when n is zero.
    /// </summary>
    public static unsafe bool MemCmp(byte[] a1, byte[] a2, int n, int j) {
        bool ret = true;
        if(a1[j] == a2[j]) fixed(byte* p1 = a1, p2 = a2) {
            byte* e1 = p1 + j;
            byte* e2 = p1 + j + n;
            byte* s1 = p2 + j;
            byte* s2 = p2 + j + n;

            // Alignment is tested only on the a1 pointers, and a2 is read at the same offsets
            // whatever its own alignment. Example: a start address of 20 mod 32 with n = 100 gives
            // 12 bytes here and 24 bytes in the next loop. That leaves 64 bytes for two word
            // passes.
            while(e1 < e2 && (int)e1 % 32 != 0) {
                var t1 = *e1++;
                var t2 = *s1++;

                if(t1 != t2) {
                    return false;
                }
            }

            while(e1 < e2 && (int)e2 % 32 != 0) {
                var t1 = *--e2;
                var t2 = *--s2;

                if(t1 != t2) {
                    return false;
                }
            }

            // After both trims, any remaining span lies between two 32-aligned addresses, so it is
            // a whole number of 32-byte blocks that each pass reads as four longs.
            while(e1 < e2) {
                var t1 = *(long*)e1;
                var t2 = *(long*)s1;

                if(t1 != t2) {
                    return false;
                } else {
                    e1 += 8;
                    s1 += 8;
                }

                t1 = *(long*)e1;
                t2 = *(long*)s1;

                if(t1 != t2) {
                    return false;
                }
                else {
                    e1 += 8;
                    s1 += 8;
                }

                t1 = *(long*)e1;
                t2 = *(long*)s1;

                if(t1 != t2) {
                    return false;
                }
                else {
                    e1 += 8;
                    s1 += 8;
                }

                t1 = *(long*)e1;
                t2 = *(long*)s1;

                if(t1 != t2) {
                    return false;
                }
                else {
                    e1 += 8;
                    s1 += 8;
                }
            }
        } else ret = false;
        
        return ret;
    }

    /// <summary>
    /// Uses the same scheme as MemCmp on one array, testing against zero. A nonzero byte at j
    /// returns false before the array is pinned.
    /// </summary>
    public static unsafe bool MemCmpZero(byte[] a, int n, int j) {
        bool ret = true;
        if(a[j] == 0) fixed(byte* p = a) {
            byte* e = p + j;
            byte* s = p + j + n;

            while(e < s && (int)e % 32 != 0) {
                var t1 = *e++;

                if(t1 != 0) {
                    return false;
                }
            }

            while(e < s && (int)s % 32 != 0) {
                var t1 = *--s;

                if(t1 != 0) {
                    return false;
                }
            }

            while(e < s) {
                var t1 = *(long*)e;

                if(t1 != 0) {
                    return false;
                } else {
                    e += 8;
                }

                t1 = *(long*)e;

                if(t1 != 0) {
                    return false;
                }
                else {
                    e += 8;
                }

                t1 = *(long*)e;

                if(t1 != 0) {
                    return false;
                }
                else {
                    e += 8;
                }

                t1 = *(long*)e;

                if(t1 != 0) {
                    return false;
                }
                else {
                    e += 8;
                }
            }
        }
        else ret = false;

        return ret;
    }

    /// <summary>
    /// Writes zeros with the same front, back and word-pass split, and does not check a[j] first.
    /// </summary>
    public static unsafe void Zeroize(byte[] a, int n, int j) {
        
        fixed(byte* p = a) {
            byte* e = p + j;
            byte* s = p + j + n;

            while(e < s && (int)e % 32 != 0) {
                *e++ = 0;
            }

            while(e < s && (int)s % 32 != 0) {
                *--s = 0;
            }

            while(e < s) {
                *(long*)e = 0;
                e += 8;

                *(long*)e = 0;
                e += 8;

                *(long*)e = 0;
                e += 8;

                *(long*)e = 0;
                e += 8;
            }
        }
    }
}
}
