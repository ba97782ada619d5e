Imports System.IO
Imports Xunit

Public Class ScriptTests
    ''' <summary>
    ''' GetTempFileName creates an empty file, which each test writes its script into and reads
    ''' back.
    ''' </summary>
    Private ReadOnly script As String = Path.GetTempFileName()

    Private Function Written() As String
        Return File.ReadAllText(script)
    End Function

    <Fact>
    Public Sub BuildScriptFileWritesScsiErrorHandlersForSpti()
        ' The spti interface gets the SCSI handler include and pops, with no Ata text anywhere.
        ' The script opens with two blank lines, selects drive 3, runs ident() and then the given
        ' body, and ends with quit(0) and a blank line.
        BuildScriptFile("spti", "spti", 3, script, "DST(1);")
        Dim text As String = Written()
        Assert.StartsWith(vbCrLf & vbCrLf & "#clearall;" & vbCrLf & "use spti;" & vbCrLf & "#include ""SeaToolsScsiErrorHandlers.rss"";" & vbCrLf, text)
        Assert.Contains("d=3;" & vbCrLf & "ident();" & vbCrLf & "DST(1);" & vbCrLf & "PopEH(""DiagScsiTransportErrorHandler"");", text)
        Assert.EndsWith("PopEH(""DiagScsiSenseErrorHandler"");" & vbCrLf & "quit(0);" & vbCrLf & vbCrLf, text)
        Assert.DoesNotContain("Ata", text)
    End Sub

    <Fact>
    Public Sub BuildScriptFileWritesAtaErrorHandlersOtherwise()
        ' Any other interface, here apti, gets the ATA handlers, popped after the body in the
        ' order shown.
        BuildScriptFile("apti", "apti", 0, script, "DST(2);")
        Dim text As String = Written()
        Assert.Contains("use apti;" & vbCrLf & "#include ""SeaToolsAtaErrorHandlers.rss"";" & vbCrLf, text)
        Assert.Contains("DST(2);" & vbCrLf & "PopEH(""DiagAtaTransportErrorHandler"");" & vbCrLf & "PopEH(""EHata"");" & vbCrLf & "quit(0);", text)
        Assert.DoesNotContain("Scsi", text)
    End Sub

    <Fact>
    Public Sub BuildScriptFileWithIncludePutsItBeforeTheDevice()
        ' This overload takes an extra include, which lands after the transport handler line and
        ' just before d=2.
        BuildScriptFile("spti", "spti", "#include ""extra.rss"";", 2, script, "DST(1);")
        Assert.Contains("SeaToolsScsiTransportErrorHandler );" & vbCrLf & "#include ""extra.rss"";" & vbCrLf & "d=2;" & vbCrLf, Written())
    End Sub

    <Fact>
    Public Sub BuildScriptFileNoEHWritesNoErrorHandlers()
        ' Without error handlers, the whole file must be exactly this frame around the body.
        BuildScriptFileNoEH("apti", "apti", 1, script, "SMART();")
        Assert.Equal(vbCrLf & vbCrLf & "#clearall;" & vbCrLf & "use apti;" & vbCrLf & "d=1;" & vbCrLf & "ident();" & vbCrLf & "SMART();" & vbCrLf & "quit(0);" & vbCrLf & vbCrLf, Written())
    End Sub

    <Fact>
    Public Sub BuildCmdLineRunsTheScriptInLegacyConsole()
        ' The script name comes last, after the fixed engine switches.
        Assert.Equal("-legacyconsole /v 2 /s 512 test.xss", BuildCmdLine("test.xss"))
    End Sub

    <Fact>
    Public Sub BuildUSBDSTNamesDeviceAndTestType()
        ' The drive's Device number becomes testDevice and the type argument becomes testType,
        ' both ahead of the usbdst.rss include.
        BuildUSBDST(script, 2, New deviceStruct With {.Device = 4})
        Assert.Contains("use spti;" & vbCrLf & "uint32 testDevice = 4;" & vbCrLf & "uint8 testType = 2;" & vbCrLf & "#include ""usbdst.rss""" & vbCrLf & "quit(0);", Written())
    End Sub

    <Fact>
    Public Sub BuildUSBGenericSetsRangeByPreBootAndTestType()
        ' With preBoot set and type 2, the range is 0 to 200000 and MaxLba is 0; with preBoot
        ' clear and type 1, stop is 1500000 and MaxLba follows it.
        BuildUSBGeneric(script, 2, New deviceStruct With {.Device = 1, .preBoot = True})
        Assert.Contains("uint32 testDevice = 1;" & vbCrLf & "uint32 start = 0;" & vbCrLf & "uint32 stop = 200000;" & vbCrLf & "MaxLba = 0;" & vbCrLf & "uint32 DSTType = 2;" & vbCrLf & "#include ""usbverify.rss""", Written())
        BuildUSBGeneric(script, 1, New deviceStruct With {.Device = 1})
        Assert.Contains("uint32 stop = 1500000;" & vbCrLf & "MaxLba = stop;" & vbCrLf & "uint32 DSTType = 1;", Written())
    End Sub

    <Fact>
    Public Sub BuildUSBIdentifyIncludesTheIdentifyScript()
        ' Only the device number is set before the identify include.
        BuildUSBIdentify(script, New deviceStruct With {.Device = 6})
        Assert.Contains("uint32 testDevice = 6;" & vbCrLf & "#include ""usbidentify.rss""" & vbCrLf & "quit(0);", Written())
    End Sub
End Class
