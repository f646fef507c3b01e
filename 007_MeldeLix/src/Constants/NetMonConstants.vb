Namespace Constants

''' <summary>
''' Names the remote-monitor trending data is saved under: the XML element and index attribute of
''' one tracker in the save file, and the registry subkey and value names beneath
''' RegistryHelpers.DisplayTitle, which ends in a backslash. Reg_NetMonData is a format that joins
''' Reg_NetMonValue or Reg_NetMonDate with a point index, so point 3 is "Value3" and "Date3".
''' </summary>
Public Module NetMonConstants

    Public Const MonitorTrackingIndexNodeName As String = "Tracker"
    Public Const MonitorTrackingIndexString As String = "Index"

    Public Const Reg_NetMonStorage As String = "NetMonStorage"
    Public Const Reg_NetMonSmoothed As String = "Smoothed"
    Public Const Reg_NetMonMax As String = "Max"
    Public Const Reg_NetMonMin As String = "Min"
    Public Const Reg_NetMonData As String = "{0}{1}"
    Public Const Reg_NetMonValue As String = "Value"
    Public Const Reg_NetMonDate As String = "Date"

    ''' <summary>
    ''' Separates the fields of packed monitor DataIn and each language-override key from its
    ''' value; MonitorDef splits both on '|'.
    ''' </summary>
    Public Const NetMonDatainSeparatorChar As Char = "|"c

End Module

End Namespace
