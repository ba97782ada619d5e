' Stand-in for SpawnCLR's SpawnApp: starts a program with piped input and output,
' writes to its input and hands back what it prints, a line at a time, without waiting.
Imports System.IO
Imports System.Text
Imports System.Threading

Namespace SpawnCLR
    Public Class SpawnApp
        Private process As Process
        Private ReadOnly output As New StringBuilder

        ''' <summary>
        ''' Starts the program that the command line names (a path that may use "\") in workingFolder.
        ''' </summary>
        Public Function Launch(ByVal commandLine As String, ByVal workingFolder As String) As Boolean
            Dim nameEnd As Integer = commandLine.IndexOf(".exe", StringComparison.OrdinalIgnoreCase) + 4
            If nameEnd < 4 Then nameEnd = If(commandLine.Contains(" "), commandLine.IndexOf(" "), commandLine.Length)
            Dim info As New ProcessStartInfo(commandLine.Substring(0, nameEnd).Replace("\"c, Path.DirectorySeparatorChar),
                                             commandLine.Substring(nameEnd).Trim()) With {
                .WorkingDirectory = workingFolder, .UseShellExecute = False,
                .RedirectStandardInput = True, .RedirectStandardOutput = True}
            Try
                process = Process.Start(info)
            Catch ex As Exception
                Return False
            End Try
            Dim reader As New Thread(AddressOf ReadOutput) With {.IsBackground = True}
            reader.Start()
            Return True
        End Function

        Private Sub ReadOutput()
            Dim buffer(4095) As Char
            Dim count As Integer = process.StandardOutput.Read(buffer, 0, buffer.Length)
            Do While count > 0
                SyncLock output
                    output.Append(buffer, 0, count)
                End SyncLock
                count = process.StandardOutput.Read(buffer, 0, buffer.Length)
            Loop
        End Sub

        Public Function Write(ByVal text As String) As Boolean
            process.StandardInput.Write(text)
            process.StandardInput.Flush()
            Return True
        End Function

        ''' <summary>
        ''' The next line printed, up to the delimiter, or an empty string while no whole line is ready.
        ''' </summary>
        Public Function GetNextLine(ByVal delimiter As String) As String
            SyncLock output
                Dim text As String = output.ToString()
                Dim lineEnd As Integer = text.IndexOf(delimiter, StringComparison.Ordinal)
                If lineEnd < 0 Then Return ""
                output.Remove(0, lineEnd + delimiter.Length)
                Return text.Substring(0, lineEnd)
            End SyncLock
        End Function
    End Class
End Namespace
