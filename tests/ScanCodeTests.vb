Imports Xunit

Public Class ScanCodeTests
    <Fact>
    Public Sub TranslateKeyGivesTheScanCodeInHex()
        ' The table must be filled first. Codes come back as uppercase hex without padding,
        ' shifted and unshifted forms of a key share one code, and an unknown character gives "0".
        IntializeScanCodes()
        Assert.Equal("10", TranslateKey("q"c))
        Assert.Equal("10", TranslateKey("Q"c))
        Assert.Equal("2", TranslateKey("!"c))
        Assert.Equal("2B", TranslateKey("\"c))
        Assert.Equal("28", TranslateKey(""""c))
        Assert.Equal("39", TranslateKey(" "c))
        Assert.Equal("0", TranslateKey("é"c))
    End Sub
End Class
