Namespace Helpers
    ''' <summary>
    ''' Reads the machine clock.
    ''' </summary>
    Public Class DateTimeHelper
        Implements IDateTimeHelper

        Public Function [Now]() As Date Implements IDateTimeHelper.Now
            Return Date.Now
        End Function

        Public Function UtcNow() As Date Implements IDateTimeHelper.UtcNow
            Return Date.UtcNow
        End Function
    End Class
End Namespace
