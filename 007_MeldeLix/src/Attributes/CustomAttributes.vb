' Defines two attributes that attach text metadata to code elements: DisplayTextAttribute holds
' one display string, and LocalizationAttribute holds a category and key pair. Each keeps its
' constructor arguments in private fields and exposes them through overridable read-only
' properties, so a derived attribute can compute the values instead of returning the stored ones.
Imports System.ComponentModel

Namespace Attributes

    ''' <summary>
    ''' AllowMultiple:=True lets one element carry several display texts, and reading them back
    ''' returns one instance per text; LocalizationAttribute below allows only one per element.
    ''' </summary>
    <AttributeUsage(AttributeTargets.All, AllowMultiple:=True)>
    Public Class DisplayTextAttribute
        Inherits Attribute

        Private _displayText As String

        Public Sub New(displayText As String)
            _displayText = displayText
        End Sub

        Public Overridable ReadOnly Property DisplayText As String
            Get
                Return _displayText
            End Get
        End Property

    End Class

    <AttributeUsage(AttributeTargets.All, AllowMultiple:=False)>
    Public Class LocalizationAttribute
        Inherits Attribute

        Private _localizationCategory As String
        Private _localizationKey As String

        Public Sub New(localizationCategory As String, localizationKey As String)
            _localizationCategory = localizationCategory
            _localizationKey = localizationKey
        End Sub

        Public Overridable ReadOnly Property LocalizationKey As String
            Get
                Return _localizationKey
            End Get
        End Property

        Public Overridable ReadOnly Property LocalizationCategory As String
            Get
                Return _localizationCategory
            End Get
        End Property

    End Class

End Namespace
