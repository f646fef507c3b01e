/*
 * Loads a native crypto library that ships as an embedded assembly resource, then calls its
 * exports by ordinal through P/Invoke. The resource is first written to a fixed temp file, and the
 * file's bytes are compared with the resource before LoadLibrary runs. Each GALRIZOCrypto class
 * then creates one native object in its constructor and passes that handle to every wrapper call.
 * Strings cross the boundary as BSTRs, and input bytes go in as unmanaged copies or pinned arrays.
 * Results the native side allocates are copied into managed memory and released with FreeBSTR or
 * the library's own DeleteBytes export.
 */
using System;
using System.Runtime.InteropServices;
using System.IO;
using System.Reflection;

namespace Janus.Cryptography
{
    /// <summary>
    /// One native crypto object for 64-bit processes. Both constructors run checkLibraryLoad before
    /// they touch GALRIZOCryptoWrap64, so the "a6.dat" imports bind to the extracted module.
    /// </summary>
    internal class GALRIZOCrypto64 : ICWACrypto
    {
        /// <summary>
        /// Returns a module handle, or zero if the load fails; the handle is kept only as the
        /// "already loaded" marker.
        /// </summary>
        [DllImport("Kernel32.dll")]
        internal static extern IntPtr LoadLibrary(string lpFileName);

        /// <summary>
        /// Static, so every instance shares it; a nonzero value makes later constructors skip
        /// extraction.
        /// </summary>
        private static IntPtr _libraryHandle = IntPtr.Zero;

        /// <summary>
        /// Callers must run this before the first call into GALRIZOCryptoWrap64. The DllImport
        /// name "a6.dat" then resolves to the module already loaded here, because Windows reuses a
        /// loaded module with the same base name instead of searching the DLL path.
        /// </summary>
        private static void checkLibraryLoad()
        {
            // A failed LoadLibrary leaves this zero, so the next constructor repeats the whole
            // extract, verify and load sequence.
            if (_libraryHandle != IntPtr.Zero)
                return;

            byte[] buffer = null;
            // The whole resource is buffered in memory because the same bytes feed both the write
            // and the later comparison.
            using (Stream file = Assembly.GetExecutingAssembly().GetManifestResourceStream($"Janus.acl.64.dll"))
            {
                buffer = new byte[file.Length];
                file.Read(buffer, 0, (int)file.Length);
                file.Close();
            }

            // The file name must stay identical to the DllImport library name in
            // GALRIZOCryptoWrap64, or the P/Invoke calls will not bind to this loaded module.
            var tempDllPath = Path.Combine(Path.GetTempPath(), "a6.dat");
            // FileMode.Create truncates and rewrites any existing copy. If another process holds
            // the file open, for example because it has already loaded it, the open throws and the
            // catch moves on to verification.
            try
            {
                using (FileStream fs = new FileStream(tempDllPath, FileMode.Create))
                {
                    fs.Write(buffer, 0, buffer.Length);
                }
            }
            // if path already exists, the existing copy is verified below
            catch (Exception) { }
            // Read access with FileShare.Read keeps writers out while the bytes are compared and
            // loaded, so the copy that is checked is the copy LoadLibrary maps. If the file does
            // not exist at all, this open throws.
            using (FileStream check = new FileStream(tempDllPath, FileMode.Open, FileAccess.Read, FileShare.Read))
            {
                // On a mismatch the exception leaves _libraryHandle at zero, so no imports have
                // been bound to a wrong module.
                if (!matchesContent(check, buffer))
                    throw new InvalidDataException("Native library file does not match the embedded resource.");
                // LoadLibrary runs while the check stream is still open, before anything can
                // rewrite the file.
                _libraryHandle = LoadLibrary(tempDllPath);
            }
        }

        /// <summary>
        /// Byte-for-byte equality of the stream's content with expected, read from the stream's
        /// current position (here the start). Example: a 4-byte file against a 3-byte resource
        /// fails on the length test without any read.
        /// </summary>
        private static bool matchesContent(Stream stream, byte[] expected)
        {
            if (stream.Length != expected.Length)
                return false;
            byte[] actual = new byte[expected.Length];
            int read = 0;
            // Read may return fewer bytes than asked, so the loop keeps going until the buffer is
            // full. A return of 0 first means the file ended early, which counts as a mismatch.
            while (read < actual.Length)
            {
                int n = stream.Read(actual, read, actual.Length - read);
                if (n <= 0)
                    return false;
                read += n;
            }
            // The first differing byte returns false; only a full match returns true.
            for (int i = 0; i < expected.Length; i++)
                if (actual[i] != expected[i])
                    return false;
            return true;
        }

        /// <summary>
        /// Opaque pointer to the native object; every wrapper call after construction passes it as
        /// cryptoPointer.
        /// </summary>
        IntPtr _instance = IntPtr.Zero;
        /// <summary>
        /// Creates a fresh native object once the library is loaded.
        /// </summary>
        public GALRIZOCrypto64()
        {
            checkLibraryLoad();
            _instance = GALRIZOCryptoWrap64.CreateNewCrypto();
        }

        /// <summary>
        /// Rebuilds a native object from a string. The BSTR is freed in finally, so it is released
        /// even if the native call throws.
        /// </summary>
        public GALRIZOCrypto64(string fromString)
        {
            checkLibraryLoad();
            IntPtr pStr = Marshal.StringToBSTR(fromString);
            try
            {
                _instance = GALRIZOCryptoWrap64.CreateCryptoFromString(pStr);
            }
            finally
            {
                Marshal.FreeBSTR(pStr);
            }
        }

        /// <summary>
        /// The native call returns a BSTR the caller owns; it is copied into a managed string and
        /// then freed.
        /// </summary>
        public string GetCryptoStringA()
        {
            IntPtr s = GALRIZOCryptoWrap64.GetCryptoStringA(_instance);
            string ret = Marshal.PtrToStringBSTR(s);
            Marshal.FreeBSTR(s);
            return ret;
        }

        public string GetCryptoStringB()
        {
            IntPtr s = GALRIZOCryptoWrap64.GetCryptoStringB(_instance);
            string ret = Marshal.PtrToStringBSTR(s);
            Marshal.FreeBSTR(s);
            return ret;
        }

        /// <summary>
        /// The input BSTR is freed as soon as the call returns, since only the result is needed
        /// afterwards. The result BSTR is copied and then freed.
        /// </summary>
        public string EncryptMessage(string message)
        {
            IntPtr pStr = Marshal.StringToBSTR(message);
            IntPtr s = GALRIZOCryptoWrap64.EncryptMessage(_instance, pStr);
            Marshal.FreeBSTR(pStr);
            string ret = Marshal.PtrToStringBSTR(s);
            Marshal.FreeBSTR(s);
            return ret;
        }

        /// <summary>
        /// Same path as EncryptMessage, using the decrypt export.
        /// </summary>
        public string DecryptMessage(string encryptedMessage)
        {
            IntPtr pStr = Marshal.StringToBSTR(encryptedMessage);
            IntPtr s = GALRIZOCryptoWrap64.DecryptMessage(_instance, pStr);
            Marshal.FreeBSTR(pStr);
            string ret = Marshal.PtrToStringBSTR(s);
            Marshal.FreeBSTR(s);
            return ret;
        }

        /// <summary>
        /// Copies the input into an HGlobal block of exactly bytes.Length bytes. The native side
        /// reports its result size through outputLen. Example: a 16-byte input gives a 16-byte
        /// block; if outputLen comes back as 32, ret is a 32-byte copy of r.
        /// </summary>
        public byte[] EncryptBytes(byte[] bytes)
        {
            IntPtr pathUnmanaged = Marshal.AllocHGlobal(bytes.Length);
            Marshal.Copy(bytes, 0, pathUnmanaged, bytes.Length);
            int outputLen = 0;
            IntPtr r = GALRIZOCryptoWrap64.EncryptBytes(_instance, pathUnmanaged, bytes.Length, out outputLen);
            Marshal.FreeHGlobal(pathUnmanaged);
            byte[] ret = new byte[outputLen];
            Marshal.Copy(r, ret, 0, outputLen);
            // r was allocated by the native library, so it goes back through that library's
            // DeleteBytes and not through FreeHGlobal.
            GALRIZOCryptoWrap64.DeleteBytes(r);
            return ret;
        }

        /// <summary>
        /// Same marshaling as EncryptBytes, with the decrypt export.
        /// </summary>
        public byte[] DecryptBytes(byte[] bytes)
        {
            IntPtr pathUnmanaged = Marshal.AllocHGlobal(bytes.Length);
            Marshal.Copy(bytes, 0, pathUnmanaged, bytes.Length);
            int outputLen = 0;
            IntPtr r = GALRIZOCryptoWrap64.DecryptBytes(_instance, pathUnmanaged, bytes.Length, out outputLen);
            Marshal.FreeHGlobal(pathUnmanaged);
            byte[] ret = new byte[outputLen];
            Marshal.Copy(r, ret, 0, outputLen);
            GALRIZOCryptoWrap64.DeleteBytes(r);
            return ret;
        }

        /// <summary>
        /// Pins the three arrays so the GC cannot move them while native code reads the inputs and
        /// writes the 32-byte output. The parallelism argument is ProcessorCount * 2 + 1, so a
        /// 4-core machine passes 9. The handles are freed in reverse order of allocation.
        /// </summary>
        public byte[] CreateHashForStorage(byte[] password, byte[] salt)
        {
            byte[] outputBytes = new byte[32];
            var pinned = GCHandle.Alloc(outputBytes, GCHandleType.Pinned);
            var pinnedPassword = GCHandle.Alloc(password, GCHandleType.Pinned);
            var pinnedSalt = GCHandle.Alloc(salt, GCHandleType.Pinned);
            GALRIZOCryptoWrap64.HashPasswordForStorageSimple(pinnedPassword.AddrOfPinnedObject(), password.Length, pinnedSalt.AddrOfPinnedObject(), salt.Length, (Environment.ProcessorCount * 2) + 1, pinned.AddrOfPinnedObject(), 32);
            pinnedSalt.Free();
            pinnedPassword.Free();
            pinned.Free();
            return outputBytes;
        }
    }

    /// <summary>
    /// Binds to library exports by ordinal ("#n"), not by name. The ordinals must match the exports
    /// of the 64-bit build and match the ordinals used in GALRIZOCryptoWrap32.
    /// </summary>
    internal class GALRIZOCryptoWrap64
    {
        [DllImport("a6.dat", EntryPoint = "#2", CharSet = CharSet.Unicode)]
        internal static extern IntPtr CreateNewCrypto();

        [DllImport("a6.dat", EntryPoint = "#1", CharSet = CharSet.Unicode)]
        internal static extern IntPtr CreateCryptoFromString(IntPtr cryptoStringBstr);

        [DllImport("a6.dat", EntryPoint = "#6", CharSet = CharSet.Unicode)]
        internal static extern void DeleteCrypto(IntPtr cryptoPointer);

        [DllImport("a6.dat", EntryPoint = "#9", CharSet = CharSet.Unicode)]
        internal static extern IntPtr GetCryptoStringA(IntPtr cryptoPointer);

        [DllImport("a6.dat", EntryPoint = "#10", CharSet = CharSet.Unicode)]
        internal static extern IntPtr GetCryptoStringB(IntPtr cryptoPointer);

        [DllImport("a6.dat", EntryPoint = "#8", CharSet = CharSet.Unicode)]
        internal static extern IntPtr EncryptMessage(IntPtr cryptoPointer, IntPtr messageBstr);

        [DllImport("a6.dat", EntryPoint = "#4", CharSet = CharSet.Unicode)]
        internal static extern IntPtr DecryptMessage(IntPtr cryptoPointer, IntPtr encryptedMessageBstr);

        /// <summary>
        /// byteLen must match the unmanaged input block; outputLen receives the length of the
        /// returned buffer, which the caller must release with DeleteBytes.
        /// </summary>
        [DllImport("a6.dat", EntryPoint = "#7", CharSet = CharSet.Unicode)]
        internal static extern IntPtr EncryptBytes(IntPtr cryptoPointer, IntPtr bytes, int byteLen, out int outputLen);

        [DllImport("a6.dat", EntryPoint = "#3", CharSet = CharSet.Unicode)]
        internal static extern IntPtr DecryptBytes(IntPtr cryptoPointer, IntPtr bytes, int byteLen, out int outputLen);

        [DllImport("a6.dat", EntryPoint = "#5", CharSet = CharSet.Unicode)]
        internal static extern void DeleteBytes(IntPtr bytes);

        /// <summary>
        /// hashByteLength must not exceed the size of the buffer behind hashBytes; the callers pass
        /// 32 for a 32-byte array.
        /// </summary>
        [DllImport("a6.dat", EntryPoint = "#11", CharSet = CharSet.Unicode)]
        internal static extern int HashPasswordForStorageSimple(IntPtr passwordBytes, int passwordByteLength, IntPtr saltBytes, int saltByteLength, int degreeOfParallelism, IntPtr hashBytes, int hashByteLength);
    }

    /// <summary>
    /// 32-bit counterpart of GALRIZOCrypto64, using the same steps with its own resource, temp
    /// file name and wrapper.
    /// </summary>
    internal class GALRIZOCrypto32 : ICWACrypto
    {
        [DllImport("Kernel32.dll")]
        internal static extern IntPtr LoadLibrary(string lpFileName);

        /// <summary>
        /// Kept separate from the 64-bit class's handle, because each class loads its own module.
        /// </summary>
        private static IntPtr _libraryHandle = IntPtr.Zero;

        private static void checkLibraryLoad()
        {
            // Same once-loaded guard as the 64-bit class.
            if (_libraryHandle != IntPtr.Zero)
                return;

            byte[] buffer = null;
            // This resource name differs from the 64-bit one; only the bitness-matching build can
            // be loaded into the process.
            using (Stream file = Assembly.GetExecutingAssembly().GetManifestResourceStream($"Janus.acl.32.dll"))
            {
                buffer = new byte[file.Length];
                file.Read(buffer, 0, (int)file.Length);
                file.Close();
            }

            // The file name must stay identical to the DllImport library name in
            // GALRIZOCryptoWrap32, so that those P/Invoke calls bind to the module loaded here.
            var tempDllPath = Path.Combine(Path.GetTempPath(), "a3.dat");
            // A locked existing file makes this write fail, and the catch hands over to the
            // verification step.
            try
            {
                using (FileStream fs = new FileStream(tempDllPath, FileMode.Create))
                {
                    fs.Write(buffer, 0, buffer.Length);
                }
            }
            // if path already exists, the existing copy is verified below
            catch (Exception) { }
            // FileShare.Read keeps writers out until LoadLibrary has mapped the checked bytes.
            using (FileStream check = new FileStream(tempDllPath, FileMode.Open, FileAccess.Read, FileShare.Read))
            {
                if (!matchesContent(check, buffer))
                    throw new InvalidDataException("Native library file does not match the embedded resource.");
                _libraryHandle = LoadLibrary(tempDllPath);
            }
        }

        /// <summary>
        /// Same length check, read-until-full loop and byte comparison as the 64-bit
        /// matchesContent.
        /// </summary>
        private static bool matchesContent(Stream stream, byte[] expected)
        {
            if (stream.Length != expected.Length)
                return false;
            byte[] actual = new byte[expected.Length];
            int read = 0;
            while (read < actual.Length)
            {
                int n = stream.Read(actual, read, actual.Length - read);
                if (n <= 0)
                    return false;
                read += n;
            }
            for (int i = 0; i < expected.Length; i++)
                if (actual[i] != expected[i])
                    return false;
            return true;
        }

        /// <summary>
        /// Native object pointer, 32 bits wide in this process; it is passed to every
        /// GALRIZOCryptoWrap32 call.
        /// </summary>
        IntPtr _instance = IntPtr.Zero;
        public GALRIZOCrypto32()
        {
            checkLibraryLoad();
            _instance = GALRIZOCryptoWrap32.CreateNewCrypto();
        }

        /// <summary>
        /// The BSTR is freed in finally whether or not creation succeeds.
        /// </summary>
        public GALRIZOCrypto32(string fromString)
        {
            checkLibraryLoad();
            IntPtr pStr = Marshal.StringToBSTR(fromString);
            try
            {
                _instance = GALRIZOCryptoWrap32.CreateCryptoFromString(pStr);
            }
            finally
            {
                Marshal.FreeBSTR(pStr);
            }
        }

        public string GetCryptoStringA()
        {
            IntPtr s = GALRIZOCryptoWrap32.GetCryptoStringA(_instance);
            string ret = Marshal.PtrToStringBSTR(s);
            Marshal.FreeBSTR(s);
            return ret;
        }

        public string GetCryptoStringB()
        {
            IntPtr s = GALRIZOCryptoWrap32.GetCryptoStringB(_instance);
            string ret = Marshal.PtrToStringBSTR(s);
            Marshal.FreeBSTR(s);
            return ret;
        }

        /// <summary>
        /// The input BSTR is freed right after the call, and the result BSTR after it is copied.
        /// </summary>
        public string EncryptMessage(string message)
        {
            IntPtr pStr = Marshal.StringToBSTR(message);
            IntPtr s = GALRIZOCryptoWrap32.EncryptMessage(_instance, pStr);
            Marshal.FreeBSTR(pStr);
            string ret = Marshal.PtrToStringBSTR(s);
            Marshal.FreeBSTR(s);
            return ret;
        }

        public string DecryptMessage(string encryptedMessage)
        {
            IntPtr pStr = Marshal.StringToBSTR(encryptedMessage);
            IntPtr s = GALRIZOCryptoWrap32.DecryptMessage(_instance, pStr);
            Marshal.FreeBSTR(pStr);
            string ret = Marshal.PtrToStringBSTR(s);
            Marshal.FreeBSTR(s);
            return ret;
        }

        /// <summary>
        /// Input is copied to HGlobal, and the output buffer from the native side is copied out and
        /// then released via DeleteBytes.
        /// </summary>
        public byte[] EncryptBytes(byte[] bytes)
        {
            IntPtr pathUnmanaged = Marshal.AllocHGlobal(bytes.Length);
            Marshal.Copy(bytes, 0, pathUnmanaged, bytes.Length);
            int outputLen = 0;
            IntPtr r = GALRIZOCryptoWrap32.EncryptBytes(_instance, pathUnmanaged, bytes.Length, out outputLen);
            Marshal.FreeHGlobal(pathUnmanaged);
            byte[] ret = new byte[outputLen];
            Marshal.Copy(r, ret, 0, outputLen);
            GALRIZOCryptoWrap32.DeleteBytes(r);
            return ret;
        }

        /// <summary>
        /// Mirrors EncryptBytes with the decrypt ordinal.
        /// </summary>
        public byte[] DecryptBytes(byte[] bytes)
        {
            IntPtr pathUnmanaged = Marshal.AllocHGlobal(bytes.Length);
            Marshal.Copy(bytes, 0, pathUnmanaged, bytes.Length);
            int outputLen = 0;
            IntPtr r = GALRIZOCryptoWrap32.DecryptBytes(_instance, pathUnmanaged, bytes.Length, out outputLen);
            Marshal.FreeHGlobal(pathUnmanaged);
            byte[] ret = new byte[outputLen];
            Marshal.Copy(r, ret, 0, outputLen);
            GALRIZOCryptoWrap32.DeleteBytes(r);
            return ret;
        }

        /// <summary>
        /// Pins the arrays for the native call and passes ProcessorCount * 2 + 1 as parallelism,
        /// for example 3 on a single-core machine.
        /// </summary>
        public byte[] CreateHashForStorage(byte[] password, byte[] salt)
        {
            byte[] outputBytes = new byte[32];
            var pinned = GCHandle.Alloc(outputBytes, GCHandleType.Pinned);
            var pinnedPassword = GCHandle.Alloc(password, GCHandleType.Pinned);
            var pinnedSalt = GCHandle.Alloc(salt, GCHandleType.Pinned);
            GALRIZOCryptoWrap32.HashPasswordForStorageSimple(pinnedPassword.AddrOfPinnedObject(), password.Length, pinnedSalt.AddrOfPinnedObject(), salt.Length, (Environment.ProcessorCount * 2)+1, pinned.AddrOfPinnedObject(), 32);
            pinnedSalt.Free();
            pinnedPassword.Free();
            pinned.Free();
            return outputBytes;
        }
    }

    /// <summary>
    /// The ordinal exports here must line up one to one with GALRIZOCryptoWrap64, because both
    /// builds sit behind the same interface.
    /// </summary>
    internal class GALRIZOCryptoWrap32
    {
            /// <summary>
            /// "a3.dat" has to match the temp file name built in GALRIZOCrypto32.checkLibraryLoad.
            /// </summary>
            [DllImport("a3.dat", EntryPoint = "#2", CharSet = CharSet.Unicode)]
            internal static extern IntPtr CreateNewCrypto();

            [DllImport("a3.dat", EntryPoint = "#1", CharSet = CharSet.Unicode)]
            internal static extern IntPtr CreateCryptoFromString(IntPtr cryptoStringBstr);

            [DllImport("a3.dat", EntryPoint = "#6", CharSet = CharSet.Unicode)]
            internal static extern void DeleteCrypto(IntPtr cryptoPointer);

            [DllImport("a3.dat", EntryPoint = "#9", CharSet = CharSet.Unicode)]
            internal static extern IntPtr GetCryptoStringA(IntPtr cryptoPointer);

            [DllImport("a3.dat", EntryPoint = "#10", CharSet = CharSet.Unicode)]
            internal static extern IntPtr GetCryptoStringB(IntPtr cryptoPointer);

            [DllImport("a3.dat", EntryPoint = "#8", CharSet = CharSet.Unicode)]
            internal static extern IntPtr EncryptMessage(IntPtr cryptoPointer, IntPtr messageBstr);

            [DllImport("a3.dat", EntryPoint = "#4", CharSet = CharSet.Unicode)]
            internal static extern IntPtr DecryptMessage(IntPtr cryptoPointer, IntPtr encryptedMessageBstr);

            /// <summary>
            /// outputLen returns the size of the native buffer that DeleteBytes must later free.
            /// </summary>
            [DllImport("a3.dat", EntryPoint = "#7", CharSet = CharSet.Unicode)]
            internal static extern IntPtr EncryptBytes(IntPtr cryptoPointer, IntPtr bytes, int byteLen, out int outputLen);

            [DllImport("a3.dat", EntryPoint = "#3", CharSet = CharSet.Unicode)]
            internal static extern IntPtr DecryptBytes(IntPtr cryptoPointer, IntPtr bytes, int byteLen, out int outputLen);

            [DllImport("a3.dat", EntryPoint = "#5", CharSet = CharSet.Unicode)]
            internal static extern void DeleteBytes(IntPtr bytes);

            [DllImport("a3.dat", EntryPoint = "#11", CharSet = CharSet.Unicode)]
            internal static extern int HashPasswordForStorageSimple(IntPtr passwordBytes, int passwordByteLength, IntPtr saltBytes, int saltByteLength, int degreeOfParallelism, IntPtr hashBytes, int hashByteLength);
    }

    /// <summary>
    /// The contract both bitness builds implement; CryptoLibraryBase keeps one implementation in
    /// _instance, so callers never see which build was chosen.
    /// </summary>
    interface ICWACrypto
    {
        byte[] DecryptBytes(byte[] bytes);

        string DecryptMessage(string encryptedMessage);

        byte[] EncryptBytes(byte[] bytes);

        string EncryptMessage(string message);

        string GetCryptoStringA();

        string GetCryptoStringB();

        byte[] CreateHashForStorage(byte[] password, byte[] salt);
    }
}
