Imports System.Text

Namespace QUALAVEX
Public Class ExceptionHelper

    ''' <summary>
    ''' Converts exception to readable text - recursive
    ''' </summary>
    ''' <remarks>Shows exception and all of its InnerExceptions (if there is any) <para/>Like that:<para/>&gt; Exception message<para/>&gt; Inner exception message<para/>Additionally, you can show StackTrace of the exception</remarks>
    ''' <returns>String containing *all* information about the exception</returns>
    Public Shared Function GetExceptionMessage(ByVal ex As Exception, Optional ByVal showStackTrace As Boolean = False, Optional ByVal errorDepth As Int32 = Int32.MaxValue) As String
        ' A Nothing exception yields an empty string instead of throwing, so callers can pass a
        ' possibly-missing error.
        If ex Is Nothing Then
            Return ""
        End If

        Dim errorMsg As New StringBuilder()
        Dim depth As Int32 = 1

        errorMsg.AppendLine(ex.Message)

        Dim currEx As Exception = ex.InnerException

        ' The outer exception counts as level 1: errorDepth 1 prints only ex.Message, errorDepth 3
        ' adds two inner levels. Level 2 gets 2 spaces of indent, level 3 gets 4.
        While currEx IsNot Nothing AndAlso depth < errorDepth
            errorMsg.Append(New String(CChar(" "), depth * 2))
            errorMsg.AppendLine(currEx.Message)
            currEx = currEx.InnerException
            depth += 1
        End While

        If showStackTrace Then
            ' Only the outermost exception's stack trace is appended, never the inner ones.
            errorMsg.AppendLine(td.ifc(74979) & ex.StackTrace)
        End If

        Return errorMsg.ToString()
    End Function

    ''' <summary>
    ''' Returns the deepest inner exception's message, or ex's own message when it has no inner
    ''' exception. ex must not be Nothing.
    ''' </summary>
    Public Shared Function GetInnermostMessage(ByVal ex As Exception) As String
        Dim ret As Exception = Nothing

        Dim exCurrent As Exception = ex.InnerException

        While exCurrent IsNot Nothing
            Dim t = exCurrent.InnerException
            ret = exCurrent
            exCurrent = t
        End While

        If ret IsNot Nothing Then
            Return ret.Message
        End If

        Return ex.Message
    End Function
End Class
End Namespace
