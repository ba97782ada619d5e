' Stand-in for the Scripting run-time's FileSystemObject (a COM class that Mono lacks):
' only CreateTextFile, and the WriteLine and Close of the file it returns.
Imports System.IO
Imports System.Runtime.InteropServices

Namespace Scripting
    <ProgId("Scripting.FileSystemObject")>
    Public Class FileSystemObject
        Public Function CreateTextFile(ByVal fileName As String, Optional ByVal overwrite As Boolean = True) As TextStream
            Return New TextStream(New FileStream(fileName, If(overwrite, FileMode.Create, FileMode.CreateNew)))
        End Function
    End Class

    Public Class TextStream
        Private ReadOnly writer As StreamWriter

        Public Sub New(ByVal stream As Stream)
            writer = New StreamWriter(stream) With {.NewLine = vbCrLf}
        End Sub

        Public Sub WriteLine(ByVal text As String)
            writer.WriteLine(text)
        End Sub

        Public Sub Close()
            writer.Close()
        End Sub
    End Class
End Namespace
