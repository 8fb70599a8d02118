' Stand-in for System.DirectoryServices as the installer uses it on IIS paths (IIS://host/W3SVC/1/Root/...).
' There is no IIS here: the metabase is an XML file that the environment variable IIS_METABASE names,
' <Metabase><Key Path="W3SVC/1/Root" Class="IIsWebVirtualDir"><Property Name="Path">...</Property></Key></Metabase>.
Imports System.IO
Imports System.Xml

Namespace System.DirectoryServices

    Public Class DirectoryEntry
        Private ReadOnly _Key As String
        Private ReadOnly _Properties As New PropertyCollection()
        Private _SchemaClassName As String

        Public Sub New(ByVal path As String)
            _Key = KeyOf(path)
            Dim element As XmlElement = FindKey(LoadMetabase(), _Key)
            ' A path whose key is not in the metabase still yields an entry in this stub, with no
            ' properties and a null SchemaClassName, whereas the library's DirectoryEntry throws a
            ' COMException when such an entry is first bound.
            If Not IsNothing(element) Then
                _SchemaClassName = element.GetAttribute("Class")
                For Each propertyElement As XmlElement In element.SelectNodes("Property")
                    _Properties(propertyElement.GetAttribute("Name"))(0) = propertyElement.InnerText
                Next
            End If
        End Sub

        Friend Sub New(ByVal key As String, ByVal schemaClassName As String)
            _Key = key
            _SchemaClassName = schemaClassName
        End Sub

        Public Shared Function Exists(ByVal path As String) As Boolean
            Return Not IsNothing(FindKey(LoadMetabase(), KeyOf(path)))
        End Function

        Public ReadOnly Property Properties() As PropertyCollection
            Get
                Return _Properties
            End Get
        End Property

        Public ReadOnly Property SchemaClassName() As String
            Get
                Return _SchemaClassName
            End Get
        End Property

        Public ReadOnly Property Children() As DirectoryEntries
            Get
                Return New DirectoryEntries(_Key)
            End Get
        End Property

        ''' <summary>
        ''' AppCreate and AppDelete make the key an application or not; Delete(className, name) removes a
        ''' child key and the keys below it. Each takes effect at once.
        ''' </summary>
        Public Function Invoke(ByVal methodName As String, ByVal ParamArray args As Object()) As Object
            Select Case methodName
                Case "AppCreate"
                    _Properties("AppRoot")(0) = "/LM/" + _Key
                    CommitChanges()
                Case "AppDelete"
                    _Properties.Remove("AppRoot")
                    CommitChanges()
                Case "Delete"
                    Dim document As XmlDocument = LoadMetabase()
                    Dim childKey As String = (_Key + "/" + CStr(args(1))).ToLowerInvariant()
                    Dim doomed As New Collections.ArrayList()
                    For Each element As XmlElement In document.SelectNodes("/Metabase/Key")
                        Dim key As String = element.GetAttribute("Path").ToLowerInvariant()
                        If key = childKey OrElse key.StartsWith(childKey + "/") Then
                            doomed.Add(element)
                        End If
                    Next
                    For Each element As XmlElement In doomed
                        element.ParentNode.RemoveChild(element)
                    Next
                    document.Save(MetabasePath())
                Case Else
                    Throw New NotSupportedException("The metabase stand-in has no method " + methodName)
            End Select
            Return Nothing
        End Function

        ''' <summary>
        ''' Writes this key and its properties into the metabase file.
        ''' </summary>
        Public Sub CommitChanges()
            Dim document As XmlDocument = LoadMetabase()
            Dim element As XmlElement = FindKey(document, _Key)
            If IsNothing(element) Then
                element = document.CreateElement("Key")
                element.SetAttribute("Path", _Key)
                element.SetAttribute("Class", _SchemaClassName)
                document.DocumentElement.AppendChild(element)
            End If
            element.IsEmpty = True
            For Each name As String In _Properties.PropertyNames
                If _Properties(name).Count = 0 Then
                    Continue For
                End If
                Dim propertyElement As XmlElement = document.CreateElement("Property")
                propertyElement.SetAttribute("Name", name)
                propertyElement.InnerText = Convert.ToString(_Properties(name)(0))
                element.AppendChild(propertyElement)
            Next
            document.Save(MetabasePath())
        End Sub

        ''' <summary>
        ''' Close does nothing in this stub; the library's Close releases the entry's system
        ''' resources.
        ''' </summary>
        Public Sub Close()
        End Sub

        Private Shared Function MetabasePath() As String
            Dim path As String = Environment.GetEnvironmentVariable("IIS_METABASE")
            If String.IsNullOrEmpty(path) Then
                Throw New InvalidOperationException("IIS_METABASE names no metabase file")
            End If
            Return path
        End Function

        Private Shared Function LoadMetabase() As XmlDocument
            Dim document As New XmlDocument()
            document.Load(MetabasePath())
            Return document
        End Function

        Private Shared Function KeyOf(ByVal path As String) As String
            If Not path.StartsWith("IIS://", StringComparison.OrdinalIgnoreCase) Then
                Throw New ArgumentException("Not an IIS path: " + path)
            End If
            Dim hostEnd As Integer = path.IndexOf("/"c, 6)
            Return If(hostEnd < 0, "", path.Substring(hostEnd + 1).TrimEnd("/"c))
        End Function

        Private Shared Function FindKey(ByVal document As XmlDocument, ByVal key As String) As XmlElement
            For Each element As XmlElement In document.SelectNodes("/Metabase/Key")
                If String.Equals(element.GetAttribute("Path"), key, StringComparison.OrdinalIgnoreCase) Then
                    Return element
                End If
            Next
            Return Nothing
        End Function
    End Class

    Public Class DirectoryEntries
        Private ReadOnly _ParentKey As String

        Friend Sub New(ByVal parentKey As String)
            _ParentKey = parentKey
        End Sub

        ''' <summary>
        ''' A new child entry; CommitChanges writes it.
        ''' </summary>
        Public Function Add(ByVal name As String, ByVal schemaClassName As String) As DirectoryEntry
            Return New DirectoryEntry(_ParentKey + "/" + name, schemaClassName)
        End Function
    End Class

    Public Class PropertyCollection
        Private ReadOnly _Values As New Collections.SortedList(StringComparer.OrdinalIgnoreCase)

        Default Public ReadOnly Property Item(ByVal propertyName As String) As PropertyValueCollection
            Get
                If Not _Values.Contains(propertyName) Then
                    _Values(propertyName) = New PropertyValueCollection()
                End If
                Return CType(_Values(propertyName), PropertyValueCollection)
            End Get
        End Property

        Public ReadOnly Property PropertyNames() As Collections.ICollection
            Get
                Return _Values.Keys
            End Get
        End Property

        Friend Sub Remove(ByVal propertyName As String)
            _Values.Remove(propertyName)
        End Sub
    End Class

    Public Class PropertyValueCollection
        Private ReadOnly _Values As New Collections.ArrayList()

        Friend ReadOnly Property Count() As Integer
            Get
                Return _Values.Count
            End Get
        End Property

        Default Public Property Item(ByVal index As Integer) As Object
            Get
                Return _Values(index)
            End Get
            Set(ByVal value As Object)
                ' Setting the index equal to Count appends the value in this stub, so the first
                ' assignment to a new property succeeds; the library's PropertyValueCollection, a
                ' CollectionBase, throws ArgumentOutOfRangeException for any index at or past
                ' Count.
                If index = _Values.Count Then
                    _Values.Add(value)
                Else
                    _Values(index) = value
                End If
            End Set
        End Property
    End Class

End Namespace
