' Stand-in for the drive test engine stxcon.exe and the drive behind it, which can't be had here.
' It appends each line it receives to stxcon.log in its working folder, and answers
' TestPasswordText(n,"text"); and TestPassword(n,upw); (upw set by upw[i] = 0xHH; and cleared by memset(upw, ...))
' with a line "100" when the bytes match the drive's password, the text of password.txt in its working folder,
' and "Fail" when they don't. It prints nothing else, and ends on quit(...); or at the end of its input.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

Module Stxcon
    Private ReadOnly statement As New Regex("upw\[(\d+)\]\s*=\s*0x([0-9A-Fa-f]{1,2})\s*;|memset\(\s*upw\b|TestPasswordText\(\s*\d+\s*,\s*""([^""]*)""\s*\)\s*;|TestPassword\(\s*\d+\s*,\s*upw\s*\)\s*;|quit\(")

    Sub Main()
        Console.Out.NewLine = vbCrLf
        Dim upw(31) As Byte
        Dim line As String = Console.ReadLine()
        Do Until line Is Nothing
            File.AppendAllText("stxcon.log", line & vbCrLf)
            For Each found As Match In statement.Matches(line)
                If found.Groups(1).Success Then
                    upw(CInt(found.Groups(1).Value)) = Convert.ToByte(found.Groups(2).Value, 16)
                ElseIf found.Value.StartsWith("memset") Then
                    Array.Clear(upw, 0, upw.Length)
                ElseIf found.Value.StartsWith("quit") Then
                    Return
                Else
                    Dim tried As Byte() = If(found.Groups(3).Success, Encoding.ASCII.GetBytes(found.Groups(3).Value), upw.TakeWhile(Function(b) b <> 0).ToArray())
                    Dim password As Byte() = Encoding.ASCII.GetBytes(File.ReadAllText("password.txt").TrimEnd(vbCr, vbLf))
                    Console.WriteLine(If(tried.SequenceEqual(password), "100", "Fail"))
                End If
            Next
            line = Console.ReadLine()
        Loop
    End Sub
End Module
