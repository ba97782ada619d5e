Imports System.IO
Imports System.Text
Imports Xunit

Public Class FileTests
    ''' <summary>
    ''' Each test gets its own folder under the temp path, named by a new GUID, because xUnit makes
    ''' a new instance per test.
    ''' </summary>
    Private ReadOnly folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
    ''' <summary>
    ''' Key and IV are 16 ASCII bytes each.
    ''' </summary>
    Private ReadOnly key As Byte() = Encoding.ASCII.GetBytes("0123456789abcdef")
    Private ReadOnly iv As Byte() = Encoding.ASCII.GetBytes("fedcba9876543210")

    ' What a script becomes in runTimeFile: comments and blank lines dropped, # lines ended, functions set apart.
    Private ReadOnly loaded As String() = {"#include ""a.rss""" & vbCrLf, "void f()", "{", "}", vbCrLf, "void g()", "{", "}", vbCrLf}
    Private Const script As String = "// a comment" & vbCrLf & "#include ""a.rss""" & vbCrLf & "void f()" & vbCrLf & "{" & vbCrLf & "}" & vbCrLf & vbCrLf & "void g()" & vbCrLf & "{" & vbCrLf & "}" & vbCrLf

    <Fact>
    Public Sub EncryptOrDecryptFileLoadsAScriptIntoRunTimeFile()
        File.WriteAllText(Path.Combine(folder, "plain.txt"), script)
        ' File names are relative and resolved inside the folder passed last; the encrypted file
        ' must differ from the plain text.
        EncryptOrDecryptFile("plain.txt", "test.xss", key, iv, CryptoAction.ActionEncrypt, folder)
        Assert.NotEqual(script, File.ReadAllText(Path.Combine(folder, "test.xss")))

        ' Decrypting a file named test.xss is expected to load the script into runTimeFile in the
        ' form shown above; out.txt is not checked.
        EncryptOrDecryptFile("test.xss", "out.txt", key, iv, CryptoAction.ActionDecrypt, folder)
        Assert.Equal(loaded, runTimeFile)
    End Sub

    <Fact>
    Public Sub EncryptOrDecryptFileTakesTheLastLineOfAnotherFileAsThePassword()
        File.WriteAllText(Path.Combine(folder, "plain.txt"), "user" & vbCrLf & "Secret1" & vbCrLf)
        EncryptOrDecryptFile("plain.txt", "fde.bin", key, iv, CryptoAction.ActionEncrypt, folder)
        ' Under the name fde.bin, decryption is expected to set fdepassword to the file's last
        ' line, without its line end.
        EncryptOrDecryptFile("fde.bin", "out.txt", key, iv, CryptoAction.ActionDecrypt, folder)
        Assert.Equal("Secret1", fdepassword)
    End Sub

    <Fact>
    Public Sub EncryptDataThenDecryptDataWithOnePasswordGivesTheScript()
        Dim target As String = Path.Combine(folder, "data.bin")
        ' CreateKey and CreateIV from the same password must give different bytes, and together
        ' they must round-trip the script.
        EncryptData(script, target, CreateKey("stx"), CreateIV("stx"))
        Assert.NotEqual(CreateKey("stx"), CreateIV("stx"))
        DecryptData(target, CreateKey("stx"), CreateIV("stx"))
        Assert.Equal(loaded, runTimeFile)
    End Sub

    <Fact>
    Public Sub DecryptAESDataTakesWhatTheLibraryGives()
        Dim target As String = Path.Combine(folder, "aes.bin")
        File.WriteAllText(target, "use apti;")
        ' The left-over entry must be gone afterwards, so DecryptAESData replaces runTimeFile's
        ' contents rather than adding to them.
        runTimeFile.Add("left over")
        DecryptAESData(target)
        Assert.Equal({"use apti;"}, runTimeFile)
    End Sub
End Class
