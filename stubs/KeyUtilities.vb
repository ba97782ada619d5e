' Stand-in for VAIOCare.Utilities' KeyUtilities.Aes. The real library decrypts with a key of its own,
' which this project neither has nor makes: this hands back the file's text as it stands and decrypts nothing.
Imports System.IO

Namespace VAIOCare.Utilities.KeyUtilities
    Public Class Aes
        Public Shared Function GetDecryptedContent(ByVal fileName As String) As String
            Return File.ReadAllText(fileName)
        End Function
    End Class
End Namespace
