/*
 * Converts between plain strings and SecureString.
 */
using System;
using System.Runtime.InteropServices;
using System.Security;

/// <summary>Conversion between plain strings and SecureString.</summary>
public static class SecureStrings
{
    public static SecureString ConvertToSecureString(string value)
    {
        var result = new SecureString();
        if (value != null)
            foreach (var c in value) result.AppendChar(c);
        // The result is made read-only after filling, so later AppendChar calls throw
        // InvalidOperationException; a null input gives an empty, read-only SecureString.
        result.MakeReadOnly();
        return result;
    }

    public static string ConvertToUnsecureString(SecureString value)
    {
        if (value == null) return null;
        var ptr = Marshal.SecureStringToGlobalAllocUnicode(value);
        // The finally block zeroes and frees the unmanaged copy even if reading fails; the
        // returned managed string is not cleared.
        try { return Marshal.PtrToStringUni(ptr); }
        finally { Marshal.ZeroFreeGlobalAllocUnicode(ptr); }
    }
}
