' Gives code the current local and UTC time through an interface.
Option Strict On
Option Explicit On


Namespace Helpers
    Public Interface IDateTimeHelper
        Function [Now]() As Date
        Function UtcNow() As Date
    End Interface
End Namespace
