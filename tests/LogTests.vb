Imports System.IO
Imports Xunit

Public Class LogTests
    Implements IDisposable

    ''' <summary>
    ''' Each instance gets a new GUID-named file in the temp folder, so no test sees another's log.
    ''' </summary>
    Private ReadOnly log As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".log")

    ''' <summary>
    ''' logging is a shared global; xUnit calls Dispose after each test, so the flag is back to
    ''' False before the next one.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        logging = False
    End Sub

    <Fact>
    Public Sub LogToFileWritesTheHeaderOnceAndNothingWhileLoggingIsOff()
        Dim drive As New deviceStruct With {.STXInterface = "apti", .Model = "ST3500418AS", .Serial = "5VM1", .FWRev = "CC38"}
        ' With logging off, no file may be created at all.
        logging = False
        LogToFile(log, "Short DST passed", drive)
        Assert.False(File.Exists(log))

        logging = True
        LogToFile(log, "Short DST passed", drive)
        LogToFile(log, "Long DST passed", drive)
        Dim lines As String() = File.ReadAllLines(log)
        Assert.StartsWith("--------------- SeaTools for Windows v", lines(0))
        Assert.Equal({"Model: ST3500418AS", "Serial Number: 5VM1", "Firmware Revision: CC38", "Short DST passed", "Long DST passed"}, lines.Skip(2))
    End Sub

    <Fact>
    Public Sub LogToFileNamesTheUnitOfAUsbDrive()
        logging = True
        ' For a USB drive marked IsDalvetia, the unit serial and model come before the drive's
        ' own. The unset firmware leaves "Firmware Revision: " empty, and a Nothing message adds
        ' no line.
        LogToFile(log, Nothing, New deviceStruct With {.STXInterface = "usb", .Model = "ST9500325AS", .Serial = "6VE2", .IsDalvetia = True,
                  .SCSIdeviceInfo = New SCSIdeviceInfoStruct With {.unitSerial = "NA0K", .unitModel = "FreeAgent Go"}})
        Assert.Equal({"Unit Serial: NA0K", "Unit Model: FreeAgent Go", "Model: ST9500325AS", "Serial Number: 6VE2", "Firmware Revision: "}, File.ReadAllLines(log).Skip(2))
    End Sub

    <Fact>
    Public Sub WriteIdentifyToLogSpellsOutTheFeatureSets()
        ' logging is False here, yet the file is written, so this writer does not depend on the
        ' flag. Levels print 2 as "Supported and enabled", 1 as "Supported not enabled" and 0 as
        ' "Not supported", with a capital S for SET MAX. 30 °C shows as 86 °F, since 30 × 9 / 5 +
        ' 32 = 86.
        Dim info As New ATAdeviceInfoStruct With {.smart = 2, .hpa = 1, .pm = 0, .sm = 1, .setmax = 0, .apm = 2, .fortyeightbit = True, .smartst = True}
        WriteIdentifyToLog(log, New deviceStruct With {.MaxLba = 976773168, .temperature = 30, .poh = 1200, .ATAdeviceInfo = info})
        Assert.Equal({"Smart: Supported and enabled", "48-bit Address feature set supported: True", "Max LBA: 976773168",
                      "Host Protected Area features: Supported not enabled", "Mandatory Power Management: Not supported",
                      "Security Mode: Supported not enabled", "SET MAX security extension: Not Supported",
                      "Advanced Power Managment: Supported and enabled", "Download Firmware: False", "SMART self-test supported: True",
                      "SMART error logging supported: False", "Drive Temperature(C/F): 30/86", "Power-On Hours: 1200"}, File.ReadAllLines(log))
    End Sub

    <Fact>
    Public Sub WriteInquiryToLogMarksUnknownValues()
        ' hoursSinceDST, poh and temperature stay at zero, which is expected to print as "---" and
        ' "--/--" instead of numbers.
        Dim info As New SCSIdeviceInfoStruct With {.peripheralDeviceType = 0, .productID = "ST3300657SS", .capacity = 585937500, .blockSize = 512, .scsifw = "0006"}
        WriteInquiryToLog(log, New deviceStruct With {.SCSIdeviceInfo = info})
        Dim lines As String() = File.ReadAllLines(log)
        Assert.Equal({"Peripheral Device Type: 0", "Product ID: ST3300657SS"}, lines.Take(2))
        Assert.Contains("Capacity (Blocks): 585937500", lines)
        Assert.Contains("Hours Since Last DST: ---", lines)
        Assert.Contains("Power-On Hours: ---", lines)
        Assert.Contains("SCSI Firmware Release Number: 0006", lines)
        Assert.Equal("Drive Temperature(C/F): --/--", lines.Last())

        ' info is a structure, so this change reaches only the second call. The log is deleted so
        ' lines from the first call can't satisfy the new checks; 40 °C gives 104 °F.
        info.hoursSinceDST = 12
        File.Delete(log)
        WriteInquiryToLog(log, New deviceStruct With {.SCSIdeviceInfo = info, .poh = 900, .temperature = 40})
        lines = File.ReadAllLines(log)
        Assert.Contains("Hours Since Last DST: 12", lines)
        Assert.Contains("Power-On Hours: 900", lines)
        Assert.Equal("Drive Temperature(C/F): 40/104", lines.Last())
    End Sub

    <Fact>
    Public Sub DebugLogAppends()
        ' No line end is added between calls, so the two texts join as "one two".
        DebugLog(log, "one ")
        DebugLog(log, "two")
        Assert.Equal("one two", File.ReadAllText(log))
    End Sub
End Class
