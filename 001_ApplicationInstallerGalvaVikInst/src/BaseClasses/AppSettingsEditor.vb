Imports System.Xml
Imports ApplicationInstaller.GalvaVik.Installer

Namespace Global.BaseClasses.Configuration

    ''' <summary>
    ''' Reads the appSettings add entries of a configuration file and writes changed values back into
    ''' the same file, leaving the rest of it as it was.
    ''' </summary>
    Public Class AppSettingsEditor

        Private _Path As String
        Private _Document As XmlDocument
        Private _Elements As New ArrayList()
        Private _Items As New ArrayList()

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Throws when the file can't be read or isn't XML.
        ''' </summary>
        Public Sub New(ByVal path As String)
            _Path = path
            _Document = New XmlDocument()
            _Document.PreserveWhitespace = True
            _Document.Load(path)
            ' By local name, so that a file whose elements are in a namespace (as ASP.NET 2.0's) is read too.
            For Each element As XmlElement In _Document.SelectNodes("/*[local-name()='configuration']/*[local-name()='appSettings']/*[local-name()='add']")
                _Elements.Add(element)
                _Items.Add(New AppSettingsItem(element.GetAttribute("key"), element.GetAttribute("value")))
            Next
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return _Items.Count
            End Get
        End Property

        Public Function Item(ByVal index As Integer) As AppSettingsItem
            Return CType(_Items(index), AppSettingsItem)
        End Function

        ''' <summary>
        ''' The item with exactly this key, or Nothing.
        ''' </summary>
        Public Function Item(ByVal key As String) As AppSettingsItem
            For Each setting As AppSettingsItem In _Items
                If setting.Key = key Then
                    Return setting
                End If
            Next
            Return Nothing
        End Function

        Public Sub Save()
            If IsNothing(_Document) Then
                Return
            End If
            For i As Integer = 0 To _Items.Count - 1
                CType(_Elements(i), XmlElement).SetAttribute("value", Item(i).Value)
            Next
            _Document.Save(_Path)
        End Sub

    End Class

End Namespace
