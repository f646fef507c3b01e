Imports System.Web
Imports System.Security.Cryptography
Imports System.Threading
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports System.ServiceProcess
Imports MiriTix
Imports QUALAVEX.NetMonitor
Imports wbem = System.Management

''' <summary>
''' Used to handle Monitor Events
''' </summary>
Friend Class HandledEventTracker
    Inherits EventHandlerBase
    ''' <summary>
    ''' This is the caller's table, not a copy, so every change is seen by whoever passed it in. Key
    ''' 0 maps to a registration count, and any other key maps to the event name, or to Nothing once
    ''' that ID was registered twice.
    ''' </summary>
    Private ReadOnly handledEvents As Hashtable

    Public Sub New(ByVal lc As Hashtable)
        Me.handledEvents = lc
    End Sub

    Public Sub RegisterEvents(events As IEnumerable(Of EventDef))
        For Each eventDefinition As EventDef In events
            RegisterEvent(eventDefinition)
        Next
    End Sub

    Public Sub RegisterEvent(ByVal event_definition As EventDef)

        With event_definition
            Select Case .EventID
                Case 0
                    'Shared Global Event ID used to collect any event that matches
                    'the name but not the event id
                    If handledEvents.ContainsKey(0) Then
                        ' Two definitions with ID 0 leave the count at 2.
                        handledEvents(0) = CInt(handledEvents(0)) + 1
                    Else
                        handledEvents.Add(0, 1)
                    End If
                Case Else
                    If handledEvents.ContainsKey(event_definition.EventID) Then
                        ' A repeated ID keeps its key but clears the name.
                        handledEvents(event_definition.EventID) = Nothing
                    Else
                        handledEvents.Add(event_definition.EventID, event_definition.Name)
                    End If
            End Select
        End With
    End Sub

    Public Sub UnregisterEvent(ByVal event_definition As EventDef)
        With event_definition
            Select Case .EventID
                Case 0
                    'Shared Global Event ID used to collect any event that matches
                    'the name but not the event id
                    Select Case CInt(handledEvents(0))
                        ' An absent key reads as Nothing, which CInt turns into 0, and
                        ' Hashtable.Remove ignores a missing key, so unregistering ID 0 with
                        ' nothing registered changes nothing.
                        Case Is <= 1
                            'Last entry
                            handledEvents.Remove(0)
                        Case Else
                            ' A count of 2 drops to 1, and the next unregister removes the key.
                            handledEvents(0) = CInt(handledEvents(0)) - 1
                    End Select
                Case Else
                    'Indexed Event ID's
                    If handledEvents.ContainsKey(event_definition.EventID) Then
                        'The entry is only removed when its value is still set
                        If handledEvents(event_definition.EventID) IsNot Nothing Then
                            handledEvents.Remove(event_definition.EventID)
                        End If
                    End If
            End Select
        End With
    End Sub
End Class
