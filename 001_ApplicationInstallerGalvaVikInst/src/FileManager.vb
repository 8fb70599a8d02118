' Reads or writes a whole text file in one call, and each method closes its stream in a Finally
' block whether or not the operation throws.
Option Strict On
Option Explicit On

Imports System.IO

Public Class FileManager

    'Reads the text from the file specified by path.
    Public Shared Function ReadTextFile(ByVal path As String) As String
        Dim reader As StreamReader
        Try
            ' Reads with the platform's default encoding, while WriteTextFile writes UTF-8.
            reader = New StreamReader(path, System.Text.Encoding.Default)
            Dim text As String = reader.ReadToEnd()
            Return text
        Finally
            If Not IsNothing(reader) Then
                ' An error while closing is swallowed, so it can't replace the text already read
                ' or an exception already in flight.
                Try
                    reader.Close()
                Catch
                End Try
            End If
        End Try
    End Function

    'Writes the text to a file (overwrite or append).
    Public Shared Sub WriteTextFile(ByVal filename As String, ByVal text As String, Optional ByVal append As Boolean = False)
        Dim writer As StreamWriter
        Try
            ' With append False an existing file is overwritten; with True the text is added at
            ' its end, and a missing file is created in either case.
            writer = New StreamWriter(filename, append, System.Text.Encoding.UTF8)
            writer.Write(text)
            writer.Flush()
        Finally
            If Not IsNothing(writer) Then
                Try
                    writer.Close()
                Catch
                End Try
            End If
        End Try
    End Sub

End Class
