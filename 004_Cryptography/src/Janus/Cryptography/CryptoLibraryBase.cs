/*
 * Picks the native crypto wrapper to match the process bitness: an IntPtr wider than 4 bytes (a
 * 64-bit process) selects GALRIZOCrypto64, otherwise GALRIZOCrypto32.
 */
using System;
namespace Janus.Cryptography
{
    public abstract class CryptoLibraryBase
    {
        internal ICWACrypto _instance;

        internal CryptoLibraryBase(bool init)
        {
            if (init)
                initLibrary();
        }

        internal void initLibrary()
        {
            if(System.Runtime.InteropServices.Marshal.SizeOf(typeof(IntPtr))>4)
                _instance = new GALRIZOCrypto64();
            else
                _instance = new GALRIZOCrypto32();
        }
    }
}
