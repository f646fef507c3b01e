Namespace Utilities
Public Structure SERVICE_DESCRIPTION
	''' <summary>
	''' This structure is passed with InfoLevel.SERVICE_CONFIG_DESCRIPTION to set a service
	''' description.
	''' </summary>
	Public lpDescription As String
End Structure
End Namespace
