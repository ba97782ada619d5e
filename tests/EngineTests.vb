Imports System.IO
Imports System.Threading
Imports Xunit

' Through the stand-in engine stubs/stxcon, built beside the tests: it logs what it receives to stxcon.log
' and tests passwords against password.txt, both in its working folder.
Public Class EngineTests
    Private ReadOnly engineLog As String

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this runs before every test. The engine is
    ''' launched from this folder, and the old log is deleted so only this test's lines are read.
    ''' password.txt holds what the engine checks against, and runTimeFile is reset to one include
    ''' line.
    ''' </summary>
    Public Sub New()
        stxEngDirectory = AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar)
        engineLog = Path.Combine(stxEngDirectory, "stxcon.log")
        File.Delete(engineLog)
        File.WriteAllText(Path.Combine(stxEngDirectory, "password.txt"), "Secret1")
        runTimeFile.Clear()
        runTimeFile.Add("#include ""security.rss""" & vbCrLf)
    End Sub

    ' The engine is lent again once freed, so a call that waits for its answer also waits for what came before.
    Private Function TryPassword(ByVal pw As String, ByVal scanCode As Boolean) As Boolean
        ' One ATA drive sits at index 1 with the serial passed to VerifyPassword, which is
        ' expected to store the borrowed connection's number in PipeNumber so it can be freed
        ' here.
        deviceCount = 1
        myDevices(1) = New deviceStruct With {.Serial = "5VM1", .STXInterface = "apti"}
        TryPassword = VerifyPassword("5VM1", pw, 0, scanCode)
        myPipes.FreePipe(myDevices(1).PipeNumber)
    End Function

    <Fact>
    Public Sub VerifyPasswordByText()
        ' A password holding a double quote and a wrong one must fail before the right one passes.
        ' The include line seeded in the constructor must then show in the engine's log, so
        ' VerifyPassword is expected to send the loaded script ahead of the test.
        Assert.False(TryPassword("Se""cret1", False))
        Assert.False(TryPassword("Secret2", False))
        Assert.True(TryPassword("Secret1", False))
        Assert.Contains("#include ""security.rss""", File.ReadAllLines(engineLog))
    End Sub

    <Fact>
    Public Sub VerifyPasswordByScanCodes()
        ' With scan codes the password goes as hex pairs; the second string is the first minus its
        ' last pair, so a prefix of the right code must fail.
        Assert.True(TryPassword("53656372657431", True))
        Assert.False(TryPassword("536563726574", True))
    End Sub

    ' Drives of each interface: one idle and one running another test before the one that runs a DST.
    Private Function AbortLog(ByVal abort As Action, ByVal lastLine As String) As String()
        ' Three interfaces times three drives fill indexes 1 to 9: apti 1 to 3, usb 4 to 6 and
        ' spti 7 to 9, with the DST-running drive at 3, 6 and 9.
        deviceCount = 0
        For Each iface As String In {"apti", "usb", "spti"}
            myDevices(deviceCount + 1) = New deviceStruct With {.STXInterface = iface, .CurrentTest = "Long DST", .Idle = True}
            myDevices(deviceCount + 2) = New deviceStruct With {.STXInterface = iface, .CurrentTest = "Short Generic"}
            myDevices(deviceCount + 3) = New deviceStruct With {.STXInterface = iface, .CurrentTest = "Short DST"}
            deviceCount += 3
        Next
        ' Device numbers equal table indexes, so each expected d= or SelectUSBDrive value names
        ' exactly one drive.
        For i = 1 To deviceCount
            myDevices(i).Device = i
        Next
        abort()
        ' The engine logs what it receives on its own schedule, so this polls up to 40 times at
        ' 250 ms, about ten seconds, for the last expected line. If that line never shows, the
        ' comparison fails on whatever was logged.
        For tries = 1 To 40
            If File.Exists(engineLog) AndAlso File.ReadAllText(engineLog).Contains(lastLine) Then Exit For
            Thread.Sleep(250)
        Next
        Return File.ReadAllLines(engineLog)
    End Function

    <Fact>
    Public Sub AbortATADSTAbortsTheAtaDrivesThatRunADST()
        Dim cmd28 As String = "cmd28(212, 0, 127, 79, 194, 224, 176);"
        ' Exact equality means only drive 3 is addressed: drive 1 is idle even though its test is
        ' a DST, and drive 2 runs a generic test.
        Assert.Equal({"#clearall;", "use apti;", "rescan(false, false);", "d=3;", cmd28}, AbortLog(AddressOf AbortATADST, cmd28))
    End Sub

    <Fact>
    Public Sub AbortUSBDSTAbortsTheUsbDrivesThatRunADST()
        Dim abort As String = "ScanUSB();SelectUSBDrive(6);ATANonData(0xb0,0,0xc2,0x4f,127,0,0xd4);"
        ' The USB abort is expected to go through spti and select drive 6 by number.
        Assert.Equal({"#clearall;", "use spti;", abort}, AbortLog(AddressOf AbortUSBDST, abort))
    End Sub

    <Fact>
    Public Sub AbortSCSIDSTAbortsTheScsiDrivesThatRunADST()
        Dim send As String = "send(cdb, 6, XFER_DATA_IN, rbuf, 32, 15, d);"
        ' For SCSI, drive 9 is selected and the command block is filled before the send line.
        Assert.Equal({"#clearall;", "use spti;", "rescan(false, false);", "d=9;",
                      "cdb[0]=0x1d; cdb[1]=0x80; cdb[2]=0x00; cdb[3]=0x00; cdb[4]=0x00; cdb[5]=0x00;", send}, AbortLog(AddressOf AbortSCSIDST, send))
    End Sub
End Class
