#Region " Imports "
Imports EvvaLin.Interfaces

#End Region

#Region " Console "

''' <summary>
''' Only UserSid and Tray are reachable through IConsole; everything else is Friend to this
''' assembly. The string properties start empty rather than Nothing, so they can be compared or
''' concatenated without null checks. CreatedAt takes local Now when the object is constructed, and
''' Tray stays Nothing until assigned.
''' </summary>
Friend Class ConsoleInfo
    Implements IConsole

#Region "Consoles.IConsole"

    ''' <summary>
    '''   The user SID
    ''' </summary>
    ''' <returns>String.</returns>
    Property UserSid As String = "" Implements IConsole.UserSid

#End Region

    ''' <summary>
    ''' Gets or sets the name.
    ''' </summary>
    ''' <value>The name.</value>
    Friend Property Name As String = ""

    ''' <summary>
    ''' Gets or sets the printers.
    ''' </summary>
    ''' <value>The printers.</value>
    Friend Property Printers As String = ""

    ''' <summary>
    ''' Gets or sets the net drives.
    ''' </summary>
    ''' <value>The net drives.</value>
    Friend Property NetDrives As String = ""

    ''' <summary>
    ''' Gets or sets a value indicating whether this <see cref="ConsoleInfo" /> is done.
    ''' </summary>
    ''' <value><c>true</c> if done; otherwise, <c>false</c>.</value>
    Friend Property Done As Boolean = False

    ''' <summary>
    ''' Gets or sets the console.
    ''' </summary>
    ''' <value>The console.</value>
    Friend Property Console As Integer

    ''' <summary>
    ''' Gets or sets the console number.
    ''' </summary>
    ''' <value>The console number.</value>
    Friend Property ConsoleNumber As Integer = 0

    ''' <summary>
    ''' Gets or sets the time this console was created.
    ''' </summary>
    ''' <value>The creation time.</value>
    Friend Property CreatedAt As Date = Now

#Region "Consoles.IConsole"

    ''' <summary>
    '''   The tray UI associated with this console
    ''' </summary>
    Public Property Tray As IRemoteTray Implements IConsole.Tray

#End Region
End Class

#End Region
