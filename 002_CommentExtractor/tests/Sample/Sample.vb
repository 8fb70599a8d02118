Imports System.Text
Imports Txt = System.Text

''' <summary>A class in the root namespace, beside <see cref="Shapes.Circle"/> and <see cref="StringBuilder"/>.</summary>
Public Class Widget
    ''' <summary>The count, in <see cref="CultureInfo"/>.</summary>
    Public Count, Total As Integer

    ''' <summary>Creates a widget.</summary>
    Public Sub New()
    End Sub

    ''' <summary>Creates a named widget.</summary>
    Public Sub New(ByVal name As String)
    End Sub

    ''' <summary>Raised on a change: Größe, Привет, Ça été.</summary>
    Public Event Changed As EventHandler

    ''' <summary>An indexed property.</summary>
    Default Public ReadOnly Property Item(ByVal index As Integer) As String
        Get
            Return ""
        End Get
    End Property

    ''' <summary>A property, <event cref="Changed">raises it</event>.</summary>
    Public Property Name() As String

    ''' <summary>ByRef and arrays.</summary>
    ''' <exception cref="Txt.EncoderFallbackException">When encoding fails.</exception>
    Public Function Read(ByRef buffer As Byte(), ByVal lines() As String) As Boolean
        Return False
    End Function

    ''' <summary>A nested class.</summary>
    Public Class Inner
        ''' <summary>Runs; <seealso cref="Widget.Count"/>.</summary>
        Private Sub Run()
        End Sub
    End Class

    ''' <summary>A delegate.</summary>
    Public Delegate Sub Callback(ByVal value As Integer)
End Class

''' <summary>A module.</summary>
Public Module Helpers
    ''' <summary>Helps, unlike <see cref="Missing.Thing"/>.</summary>
    ''' <permission cref="System.Security.PermissionSet">Anyone.</permission>
    Public Sub Help()
    End Sub
End Module

Namespace Shapes
    ''' <summary>A structure.</summary>
    Public Structure Circle
        ''' <summary>The radius.</summary>
        Public Radius As Double
    End Structure

    ''' <summary>An interface.</summary>
    Public Interface IShape
        ''' <summary>The area of a <see cref="Circle"/>.</summary>
        Function Area() As Double
    End Interface

    ''' <summary>An enum.</summary>
    Public Enum Kind
        ''' <summary>Round.</summary>
        Round
        ''' <summary>Square.</summary>
        Square
    End Enum
End Namespace

Namespace Global.Other
    ''' <summary>Outside the root namespace.</summary>
    Public Class Thing
    End Class
End Namespace
