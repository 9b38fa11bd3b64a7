' Stand-in for Scripting.FileSystemObject, the Windows scripting runtime that SEPA creates with
' CreateObject, which these machines lack. It holds only what SEPA calls: CreateTextFile and the
' text stream's WriteLine and Close, writing the real file in the ANSI code page of a Spanish
' Windows (1252), as the real one writes a text file that is not Unicode.
Imports System.IO
Imports System.Runtime.InteropServices

<ProgId("Scripting.FileSystemObject")>
Public Class FileSystemObject

    ' The path may be written Windows' way, with backslashes.
    Public Function CreateTextFile(fileName As String, Optional overwrite As Boolean = True) As TextStream
        Dim path As String = fileName.Replace("\"c, IO.Path.DirectorySeparatorChar)
        If Not overwrite AndAlso File.Exists(path) Then Throw New IOException("File already exists: " & path)
        Return New TextStream(New StreamWriter(path, False, Text.Encoding.GetEncoding(1252)) With {.NewLine = vbCrLf})
    End Function
End Class

Public Class TextStream
    Private ReadOnly writer As StreamWriter

    Friend Sub New(writer As StreamWriter)
        Me.writer = writer
    End Sub

    Public Sub WriteLine(text As String)
        writer.WriteLine(text)
    End Sub

    Public Sub Close()
        writer.Close()
    End Sub
End Class
