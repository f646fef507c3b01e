' Splits a raw SMBIOS table into per-structure byte records and maps structure type numbers to
' record classes. ParseStrings jumps over each formatted area by its length byte, ends each string
' set at a double zero byte, and wraps the span in an IndexedItem with a version.
Option Strict On
Option Explicit On

Friend Module SmbiosParser

    ''' <summary>
    ''' The version defaults to the digits of data(1) and data(2) joined as text, e.g. 2 and 8 give
    ''' 28; element 0 of the result stays Nothing, so records start at index 1.
    ''' </summary>
    Public Function ParseStrings(ByVal data() As Byte, Optional ByVal startIndex As Integer = 8, Optional ByVal version As Integer = 0) As SmbiosRecords.IndexedItem()
        Dim structureStart As Integer = startIndex
        Diagnostics2.Tracer.WriteTrace(StringTable.fmf(201288) & CStr(data(1)) & StringTable.fmf(34036) & CStr(data(2)), New Object() {})
        If version = 0 Then
            version = CInt(CStr(data(1)) & CStr(data(2)))
        End If
        Diagnostics2.Tracer.WriteTrace(StringTable.fmf(201333) & CStr(data(3)), New Object() {})
        Dim index As Integer
        Dim items() As SmbiosRecords.IndexedItem = New SmbiosRecords.IndexedItem(0) {}
        For index = startIndex To data.Length - 2
            If index = structureStart + 1 Then
                ' A length of 3 or more moves index to structureStart + length - 1, and Next lands
                ' on the first string byte, e.g. start 8 with length 24 reaches 32; smaller
                ' lengths stop parsing.
                If data(index) > 0 And data(index) - 2 >= 1 Then
                    Diagnostics2.Tracer.WriteTrace(StringTable.fmf(201232) & CStr(index) & StringTable.fmf(34036) & CStr(data(index)), New Object() {})
                    index += data(index) - 2
                Else
                    Exit For
                End If
            ElseIf index > structureStart + 4 AndAlso (data(index) = 0 And data(index + 1) = 0) Then
                Dim buffer(0 To index - structureStart) As Byte
                Array.Copy(sourceArray:=data, sourceIndex:=structureStart, destinationArray:=buffer, destinationIndex:=0, length:=buffer.Length)
                ReDim Preserve items(items.Length)
                items(items.Length - 1) = New SmbiosRecords.IndexedItem(buffer, version)
                Erase buffer
                structureStart = index + 2
            End If
        Next
        Return items
    End Function

    ''' <summary>
    ''' Types without a case, such as 5 or 8, return Nothing.
    ''' </summary>
    Public Function CreateStructure(ByVal data() As Byte, ByVal structureType As Integer, ByVal offset As Integer, ByVal length As Integer) As Object
        Select Case structureType
            Case 4
                Return New SmbiosRecords.ProcessorInfo(data, offset, length)
            Case 17
                Return New SmbiosRecords.MemoryDeviceInfo(data, offset, length)
            Case 0
                Return New SmbiosRecords.BiosInfo(data, offset, length)
            Case 1
                Return New SmbiosRecords.SystemInfo(data, offset, length)
            Case 2
                Return New SmbiosRecords.BaseBoardStructure(data, offset, length)
            Case 3
                Return New SmbiosRecords.ChassisInfo(data, offset, length)
            Case 6
                Return New SmbiosRecords.MemoryModuleInfo(data, offset, length)
            Case 7
                Return New SmbiosRecords.CacheStructure(data, offset, length)
            Case 9
                Return New SmbiosRecords.SlotStructure(data, offset, length)
            Case 27
                Return New SmbiosRecords.CoolingDeviceStructure(data, offset, length)
        End Select
        Return Nothing
    End Function

End Module
