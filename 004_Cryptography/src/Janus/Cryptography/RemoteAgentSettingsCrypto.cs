using System;
namespace Janus.Cryptography
{
    /// <summary>
    /// Holds the agent's system (server) password and computer password in their encrypted form
    /// and decrypts them through the native crypto library. The key is a crypto string that
    /// rebuilds the key's crypto object; the system password serves in the same way as the key of
    /// the computer password.
    /// </summary>
    public class RemoteAgentSettingsCrypto : CryptoLibraryBase, IDisposable
    {
        private string _systemPasswordEncrypted;
        private string _computerPasswordEncrypted;

        /// <summary>
        /// Without a key the base class creates a new crypto object; with one the object is
        /// rebuilt from it. Both paths load the native library before anything else is done.
        /// </summary>
        public RemoteAgentSettingsCrypto(string encryptedSystemPassword, string encryptedComputerPassword, string key)
            : base(string.IsNullOrEmpty(key))
        {
            if (!string.IsNullOrEmpty(key))
                _instance = createCryptoFromString(key);
            _systemPasswordEncrypted = encryptedSystemPassword;
            _computerPasswordEncrypted = encryptedComputerPassword;
        }

        /// <summary>
        /// Picks the build by pointer size, as CryptoLibraryBase.initLibrary does for a new object.
        /// </summary>
        private static ICWACrypto createCryptoFromString(string cryptoString)
        {
            if (System.Runtime.InteropServices.Marshal.SizeOf(typeof(IntPtr)) > 4)
                return new GALRIZOCrypto64(cryptoString);
            else
                return new GALRIZOCrypto32(cryptoString);
        }

        /// <summary>
        /// Decrypted with the crypto object rebuilt from the system password, on every read.
        /// </summary>
        public string ComputerPassword
        {
            get
            {
                return createCryptoFromString(SystemPassword).DecryptMessage(_computerPasswordEncrypted);
            }
            set
            {
                // Uses the current system password as the key, so set SystemPassword first.
                _computerPasswordEncrypted = createCryptoFromString(SystemPassword).EncryptMessage(value);
            }
        }

        /// <summary>
        /// Decrypted with the key's crypto object, on every read.
        /// </summary>
        public string SystemPassword
        {
            get
            {
                return _instance.DecryptMessage(_systemPasswordEncrypted);
            }
            set
            {
                _systemPasswordEncrypted = _instance.EncryptMessage(value);
            }
        }

        /// <summary>
        /// The key's crypto string, which the constructor takes back as its key.
        /// </summary>
        public string KeyEncrypted
        {
            get
            {
                return _instance.GetCryptoStringA();
            }
        }

        public string ComputerPasswordEncrypted
        {
            get
            {
                return _computerPasswordEncrypted;
            }
        }

        public string SystemPasswordEncrypted
        {
            get
            {
                return _systemPasswordEncrypted;
            }
        }

        /// <summary>
        /// Encrypts with the key that the system password is encrypted with.
        /// </summary>
        public string Encrypt(string value)
        {
            return _instance.EncryptMessage(value);
        }

        /// <summary>
        /// Decrypts with the key that the system password is encrypted with.
        /// </summary>
        public string Decrypt(string value)
        {
            return _instance.DecryptMessage(value);
        }

        /// <summary>
        /// The wrapper offers no call that releases the native object, so this drops the
        /// reference to it; any later call throws NullReferenceException.
        /// </summary>
        public void Dispose()
        {
            _instance = null;
        }
    }
}
