Namespace Utilities
Public Structure PRINTER_DEFAULTS
	Public pDatatype As String
	Public pDevMode As IntPtr
	''' <summary>
	''' DesiredAccess takes PrinterAccessRights values such as PRINTER_ACCESS_USE.
	''' </summary>
	Public DesiredAccess As Integer
End Structure
End Namespace
