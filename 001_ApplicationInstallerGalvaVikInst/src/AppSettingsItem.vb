' Holds one key and value pair from the application settings, as returned by AppSettingsEditor,
' with both set together by the two-argument constructor or one at a time through the properties.
Option Strict On
Option Explicit On

Public Class AppSettingsItem

#Region "Properties"
    Private _Key As String
    Public Property Key() As String
        Get
            Return _Key
        End Get
        Set(ByVal Value As String)
            _Key = Value
        End Set
    End Property

    Private _Value As String
    Public Property Value() As String
        Get
            Return _Value
        End Get
        Set(ByVal Value As String)
            _Value = Value
        End Set
    End Property
#End Region

#Region "Constructors"
    Public Sub New()
    End Sub
    Public Sub New(ByVal Key As String, ByVal Value As String)
        _Key = Key
        _Value = Value
    End Sub
#End Region

    ''' <summary>
    ''' Returns only the key, so wherever the item is shown as text, its value stays out of view.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return _Key
    End Function

End Class
