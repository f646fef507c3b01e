/*
 * Wraps a native library, embedded in the assembly as a 32-bit and a 64-bit build, that builds a
 * request string from installer data, a pin query response, a token and a pin, then checks a
 * response and yields additional data and a password. Raiclo picks the build that matches the
 * process pointer size and turns its inputs into BSTRs. It keeps those BSTRs for its whole life,
 * because the same pointers go to every later native call. The constructor must succeed before
 * ValidateResponse, and Password returns a value only after ValidateResponse has set additional
 * data. Dispose or the finalizer frees every BSTR still held.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Reflection;
using System.Security;

namespace Evriren
{
	public class Raiclo : IDisposable
	{
		private string _requestString;
		private string _additionalData;
		private string _response;
		private string _installerData;
		private SecureString _password;
		/// <summary>
		/// Either Raiclo64 or Raiclo32, chosen once in the constructor; every native call goes
		/// through it.
		/// </summary>
		private IRaicloNative _instance;
		private bool _disposedValue;

		public string RequestPost { get { return _requestString; } }
		public string AdditionalData { get { return _additionalData; } }
		
		/// <summary>
		/// BSTRs owned by this object; Dispose frees each one and resets it to IntPtr.Zero, so a
		/// nonzero value means memory is still held.
		/// </summary>
		private IntPtr _installerDataBstr = IntPtr.Zero;
		private IntPtr _tokenBstr = IntPtr.Zero;
		private IntPtr _pinBstr = IntPtr.Zero;
		/// <summary>
		/// Filled by the native request call: with error text when generation fails, otherwise with
		/// data that ValidateResponse and Peek pass back in.
		/// </summary>
		private IntPtr _receiveDataBstr = IntPtr.Zero;
		private IntPtr _responeBstr = IntPtr.Zero;
		private IntPtr _pinQueryResponseBstr = IntPtr.Zero;

		/// <summary>
		/// Only installerData, pinQueryResponse and token are checked; each throws
		/// ArgumentNullException when null or empty, while pin is passed on unchecked.
		/// </summary>
		public Raiclo( String installerData, String pinQueryResponse, String token, String pin)
		{
			// Let's not bother validating the pin at this time.
			if( string.IsNullOrEmpty( installerData))
			{
				throw new System.ArgumentNullException("installerData", "Installer data cannot be null.");
			}
			if( string.IsNullOrEmpty( pinQueryResponse))
			{
				throw new System.ArgumentNullException("pinQueryResponse", "Pin query response data cannot be null.");
			}
			if( string.IsNullOrEmpty( token))
			{
				throw new System.ArgumentNullException("token", "token cannot be null.");
			}

			_installerData = installerData;

			// create our instance so we can use the rest of the functions.
			if( Marshal.SizeOf( typeof( IntPtr)) > 4)
			{
				_instance = new Raiclo64();
			}
			else
			{
				_instance = new Raiclo32();
			}

			// Convert all strings to marshallable Unicode.
			_installerDataBstr = Marshal.StringToBSTR( installerData);
			_tokenBstr = Marshal.StringToBSTR( token);
			_pinBstr = Marshal.StringToBSTR( pin);
			_pinQueryResponseBstr = Marshal.StringToBSTR( pinQueryResponse);

			// Returns a new BSTR holding the request on success, or IntPtr.Zero on failure, in
			// which case receiveData may carry an error message.
			IntPtr ptrMethodReturn = _instance.GenerateWebRequest( _installerDataBstr, _pinQueryResponseBstr, _tokenBstr, _pinBstr, ref _receiveDataBstr);

			if ( IntPtr.Zero == ptrMethodReturn)
			{
				// We are expecting a receive data if the return is null.
				if( IntPtr.Zero != _receiveDataBstr)
				{
					// The error text becomes the exception message; its BSTR stays in
					// _receiveDataBstr until Dispose frees it.
					throw new System.Exception( Marshal.PtrToStringBSTR( _receiveDataBstr));
				}

				// Consider a generic error.
				throw new System.Exception("Unable to generate the web request for unknown reason.");
			}

			// The returned BSTR is copied into a managed string and freed at once, since nothing
			// else uses it.
			_requestString = Marshal.PtrToStringBSTR( ptrMethodReturn);

			Marshal.FreeBSTR( ptrMethodReturn);
		}

		/// <summary>
		/// Passes the response, together with the stored installer and receive data, to the native
		/// check. Any additional data that comes back is copied into AdditionalData and its BSTR
		/// freed, and the native result is returned unchanged.
		/// </summary>
		public bool ValidateResponse( String response)
		{
			_response = response;
			// Kept until Dispose because Password's Peek calls pass it again.
			_responeBstr = Marshal.StringToBSTR( response);

			IntPtr additionalDataPtr = IntPtr.Zero;
			Boolean retVal = _instance.ValidateResponse( _installerDataBstr, _receiveDataBstr, _responeBstr, ref additionalDataPtr);

			if( IntPtr.Zero != additionalDataPtr)
			{
				_additionalData = Marshal.PtrToStringBSTR( additionalDataPtr);
				Marshal.FreeBSTR( additionalDataPtr);
			}

			return retVal;
		}

		/// <summary>
		/// Built once on first read and then cached; stays null while no additional data has been
		/// received.
		/// </summary>
		public SecureString Password
		{
			get
			{
				if (null == _instance)
				{
					return null;
				}
				if ( null == _additionalData)
				{
					// Password is invalid.
					return null;
				}
				if( null == _password)
				{
					_password = new SecureString();
					// Each Peek call returns the next character, and a zero character ends the
					// sequence. For example, a password of "ab" takes three calls returning 'a',
					// 'b', then 0.
					char c = _instance.Peek( _installerDataBstr, _receiveDataBstr, _responeBstr);
					while( 0 != c)
					{
						_password.AppendChar( c);
						c = _instance.Peek( _installerDataBstr, _receiveDataBstr, _responeBstr);
					}
					// Made read-only so callers sharing the cached instance cannot change it.
					_password.MakeReadOnly();
				}
				return _password;
			}
		}

		/// <summary>
		/// Frees whatever BSTRs are still held. The flag makes a second call, such as the finalizer
		/// after Dispose, do nothing.
		/// </summary>
		protected virtual void Dispose( bool disposing)
		{
			if( false == _disposedValue)
			{
				// Free allocated memory!
				if( IntPtr.Zero != _installerDataBstr)
				{
					Marshal.FreeBSTR( _installerDataBstr);
					_installerDataBstr = IntPtr.Zero;
				}
				if( IntPtr.Zero != _tokenBstr)
				{
					Marshal.FreeBSTR( _tokenBstr);
					_tokenBstr = IntPtr.Zero;
				}
				if( IntPtr.Zero != _pinBstr)
				{
					Marshal.FreeBSTR( _pinBstr);
					_pinBstr = IntPtr.Zero;
				}
				if( IntPtr.Zero != _receiveDataBstr)
				{
					Marshal.FreeBSTR( _receiveDataBstr);
					_receiveDataBstr = IntPtr.Zero;
				}
				if( IntPtr.Zero != _responeBstr)
				{
					Marshal.FreeBSTR( _responeBstr);
					_responeBstr = IntPtr.Zero;
				}
				if( IntPtr.Zero != _pinQueryResponseBstr)
				{
					Marshal.FreeBSTR( _pinQueryResponseBstr);
					_pinQueryResponseBstr = IntPtr.Zero;
				}

				_disposedValue = true;
			}
		}

		~Raiclo()
		{
			Dispose( false);
		}

		public void Dispose()
		{
			Dispose( true);
			// The memory is already freed, so the finalizer need not run.
			GC.SuppressFinalize( this);
		}
	}

	/// <summary>
	/// Loads the 64-bit native build; Raiclo32 below does the same with its own resource and file
	/// name.
	/// </summary>
	internal class Raiclo64 : IRaicloNative
	{
		// Method for loading up our other file. We do this because internal dll might not be being used.
		// Copies to a temporary file!
		[DllImport("Kernel32.dll")]
		internal static extern IntPtr LoadLibrary( string lpFileName);
		/// <summary>
		/// The static handle means extraction happens once per process when it succeeds. The
		/// library bytes are written to a new random folder under the temp path and loaded from
		/// there. If LoadLibrary returns IntPtr.Zero, the handle stays zero and the next call
		/// extracts again into another new folder.
		/// </summary>
		private static void checkLibraryLoad()
		{
			if( IntPtr.Zero == _libraryHandle)
			{
				// Extract from the assembly to a temporary location and load.
				byte[] b = null;
				using (Stream s = Assembly.GetExecutingAssembly().GetManifestResourceStream("Evriren.raicln.64.dll"))
				{
					b = new byte[s.Length];
					s.Read( b, 0, (Int32)s.Length);
					s.Close();
				}

				string tempDir = Path.Combine( Path.GetTempPath(), Path.GetRandomFileName());
				Directory.CreateDirectory( tempDir);
				string tempFile = Path.Combine( tempDir, "a7.dat");
				// CreateNew throws if the file already exists; the freshly created random folder
				// keeps that from happening.
				using( FileStream fs = new FileStream( tempFile, System.IO.FileMode.CreateNew))
				{
					fs.Write( b, 0, b.Length);
				}

				// Once a module named a7.dat is loaded, the DllImport entries in Wrap64 that name
				// the same file resolve to it.
				_libraryHandle = LoadLibrary( tempFile);
			}
		}

		internal Raiclo64()
		{
			checkLibraryLoad();
		}

		/// <summary>
		/// Each call checks the load first so the import below can be resolved.
		/// </summary>
		public IntPtr GenerateWebRequest( IntPtr installerData, IntPtr pinResponse, IntPtr token, IntPtr pin, ref IntPtr receiveData)
		{
			checkLibraryLoad();

			return Wrap64.GenerateWebRequest( installerData, pinResponse, token, pin, ref receiveData);
		}

		public bool ValidateResponse( IntPtr installerData, IntPtr receiveData, IntPtr response, ref IntPtr additionalData)
		{
			checkLibraryLoad();
			// Cleared so that a native call which sets nothing reads as no additional data.
			additionalData = IntPtr.Zero;
			return Wrap64.ValidateResponse( installerData, receiveData, response, ref additionalData);
		}

		public Char Peek(IntPtr installerData, IntPtr receiveData, IntPtr response)
		{
			checkLibraryLoad();
			return Wrap64.Peek( installerData, receiveData, response);
		}

		/// <summary>
		/// Shared by all instances, and IntPtr.Zero until the library has loaded.
		/// </summary>
		static IntPtr _libraryHandle = IntPtr.Zero;
	}

	internal class Raiclo32 : IRaicloNative
	{
		// Method for loading up our other file. We do this because internal dll might not be being used.
		// Copies to a temporary file!
		[DllImport("Kernel32.dll")]
		internal static extern IntPtr LoadLibrary(string lpFileName);
		private static void checkLibraryLoad()
		{
			if( IntPtr.Zero == _libraryHandle)
			{
				// Extract from the assembly to a temporary location and load.
				byte[] b = null;
				using (Stream s = Assembly.GetExecutingAssembly().GetManifestResourceStream("Evriren.raicln.32.dll"))
				{
					b = new byte[s.Length];
					s.Read( b, 0, (Int32)s.Length);
					s.Close();
				}

				string tempDir = Path.Combine( Path.GetTempPath(), Path.GetRandomFileName());
				Directory.CreateDirectory( tempDir);
				string tempFile = Path.Combine( tempDir, "a4.dat");
				using( FileStream fs = new FileStream( tempFile, System.IO.FileMode.CreateNew))
				{
					fs.Write( b, 0, b.Length);
				}

				_libraryHandle = LoadLibrary( tempFile);
			}
		}

		internal Raiclo32()
		{
			checkLibraryLoad();
		}

		public IntPtr GenerateWebRequest( IntPtr installerData, IntPtr pinResponse, IntPtr token, IntPtr pin, ref IntPtr receiveData)
		{
			checkLibraryLoad();

			return Wrap32.GenerateWebRequest( installerData, pinResponse, token, pin, ref receiveData);
		}

		public bool ValidateResponse( IntPtr installerData, IntPtr receiveData, IntPtr response, ref IntPtr additionalData)
		{
			checkLibraryLoad();
			additionalData = IntPtr.Zero;
			return Wrap32.ValidateResponse( installerData, receiveData, response, ref additionalData);
		}

		public Char Peek(IntPtr installerData, IntPtr receiveData, IntPtr response)
		{
			checkLibraryLoad();
			return Wrap32.Peek( installerData, receiveData, response);
		}

		static IntPtr _libraryHandle = IntPtr.Zero;
	}
	/// <summary>
	/// Entry points are bound by ordinal rather than by name, in the library that Raiclo64 loads.
	/// </summary>
	internal class Wrap64
	{
		[DllImport("a7.dat", EntryPoint="#1", CharSet=System.Runtime.InteropServices.CharSet.Unicode)]
		internal extern static IntPtr GenerateWebRequest(IntPtr installerData, IntPtr pinResponse, IntPtr token, IntPtr pin, ref IntPtr receiveData);

		[DllImport("a7.dat", EntryPoint="#3", CharSet=System.Runtime.InteropServices.CharSet.Unicode)]
		internal extern static bool ValidateResponse(IntPtr installerData, IntPtr receiveData, IntPtr response, ref IntPtr additionalData);

		[DllImport("a7.dat", EntryPoint="#2", CharSet=System.Runtime.InteropServices.CharSet.Unicode)]
		internal extern static char Peek(IntPtr installerData, IntPtr receiveData, IntPtr response);
	}

	internal class Wrap32
	{
		[DllImport("a4.dat", EntryPoint = "#1", CharSet = System.Runtime.InteropServices.CharSet.Unicode)]
		internal extern static IntPtr GenerateWebRequest(IntPtr installerData, IntPtr pinResponse, IntPtr token, IntPtr pin, ref IntPtr receiveData);

		[DllImport("a4.dat", EntryPoint = "#3", CharSet = System.Runtime.InteropServices.CharSet.Unicode)]
		internal extern static bool ValidateResponse(IntPtr installerData, IntPtr receiveData, IntPtr response, ref IntPtr additionalData);

		[DllImport("a4.dat", EntryPoint = "#2", CharSet = System.Runtime.InteropServices.CharSet.Unicode)]
		internal extern static char Peek(IntPtr installerData, IntPtr receiveData, IntPtr response);
	}
	/// <summary>
	/// Common surface for both builds, so Raiclo need not know which one it holds.
	/// </summary>
	internal interface IRaicloNative
	{
		IntPtr GenerateWebRequest(IntPtr installerData, IntPtr pinResponse, IntPtr token, IntPtr pin, ref IntPtr receiveData);
		bool ValidateResponse(IntPtr installerData, IntPtr receiveData, IntPtr response, ref IntPtr additionalData);
		char Peek(IntPtr installerData, IntPtr receiveData, IntPtr response);
	}
}
