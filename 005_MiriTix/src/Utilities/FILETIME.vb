Namespace Utilities
Public Structure FILETIME
	''' <summary>
	''' The 64-bit value is (dwHighDateTime &lt;&lt; 32) Or dwLowDateTime, counted in 100-nanosecond
	''' units.
	''' </summary>
	Public dwLowDateTime As UInteger
	Public dwHighDateTime As UInteger
End Structure
End Namespace
