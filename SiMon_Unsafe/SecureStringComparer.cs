using System;
using System.Runtime.InteropServices;
using System.Security;

namespace SiMon_Unsafe
{
    public static class SecureStringComparer
    {
        /// <summary>
        /// Compares two secure strings character by character in unmanaged memory, without making
        /// managed copies. Two nulls are equal; null and a string are not.
        /// </summary>
        public static unsafe bool SecureStringEqual(SecureString s1, SecureString s2)
        {
            if (s1 == null || s2 == null) return s1 == s2;
            if (s1.Length != s2.Length) return false;
            IntPtr b1 = IntPtr.Zero, b2 = IntPtr.Zero;
            try
            {
                b1 = Marshal.SecureStringToBSTR(s1);
                b2 = Marshal.SecureStringToBSTR(s2);
                char* p1 = (char*)b1, p2 = (char*)b2;
                for (int i = 0; i < s1.Length; i++)
                    if (p1[i] != p2[i]) return false;
                return true;
            }
            finally
            {
                if (b1 != IntPtr.Zero) Marshal.ZeroFreeBSTR(b1);
                if (b2 != IntPtr.Zero) Marshal.ZeroFreeBSTR(b2);
            }
        }
    }
}
