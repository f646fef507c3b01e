' Declares Windows process, security-attribute and access-token layouts and enums used when
' calling native process and token functions.
Option Strict Off
Option Explicit On

Namespace WelteTra
	
	Friend Structure PROCESS_INFORMATION
		Dim hProcess As IntPtr
		Dim hThread As IntPtr
		Dim dwProcessId As Integer
		Dim dwThreadId As Integer
	End Structure
	Friend Structure SECURITY_ATTRIBUTES
		Dim nLength As UInteger
		Dim lpSecurityDescriptor As IntPtr
		''' <summary>
		''' Without other marshalling attributes, a Boolean field marshals as a 4-byte Windows BOOL.
		''' </summary>
		Dim bInheritHandle As Boolean
	End Structure
	
	Friend Enum SECURITY_IMPERSONATION_LEVEL
		SecurityAnonymous
		SecurityIdentification
		SecurityImpersonation
		SecurityDelegation
	End Enum
	
	Friend Enum TOKEN_TYPE
		''' <summary>
		''' TokenPrimary is set to 1, so TokenImpersonation becomes 2, while the impersonation
		''' levels above start at 0.
		''' </summary>
		TokenPrimary = 1
		TokenImpersonation
	End Enum
End Namespace
