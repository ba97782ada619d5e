' What a caller of the library does: sorts two drives by model, writes an engine script for the ATA drive,
' logs its identify data and verifies its password through the stand-in engine (stubs/stxcon).
' Everything it writes lands in the folder it runs from.
Imports System.IO

Module Example
    Sub Main()
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar)

        deviceCount = 2
        myDevices(1) = New deviceStruct With {.Device = 0, .STXInterface = "apti", .Model = "ST3500418AS", .Serial = "5VM1ABCD",
            .FWRev = "CC38", .MaxLba = 976773168, .temperature = 31, .poh = 1520,
            .ATAdeviceInfo = New ATAdeviceInfoStruct With {.smart = 2, .hpa = 1, .sm = 1, .apm = 2, .fortyeightbit = True, .smartst = True}}
        myDevices(2) = New deviceStruct With {.Device = 1, .STXInterface = "usb", .Model = "ST9500325AS", .Serial = "6VE2WXYZ",
            .SCSIdeviceInfo = New SCSIdeviceInfoStruct With {.unitModel = "FreeAgent Go", .unitSerial = "NA0KJ1"}}
        For i = 1 To deviceCount
            Dim model As String = myDevices(i).Model
            myDevices(i).IsDalvetia = IsDalvetia(model)
            Console.WriteLine("{0} ({1}): Dalvetia {2}, SATA {3}, PATA {4}, SCSI {5}, SAS {6}, Fibre Channel {7}", model, myDevices(i).STXInterface,
                              myDevices(i).IsDalvetia, IsSATA(model), IsPATA(model), IsSCSI(model), IsSAS(model), IsFiberChannel(model))
        Next

        Dim script As String = Path.Combine(folder, "ShortDST.txt")
        BuildScriptFile("apti", "apti", myDevices(1).Device, script, "ShortDST();")
        Console.WriteLine("Script written to {0}; the engine runs it as: stxcon.exe {1}", script, BuildCmdLine(script))

        logging = True
        Dim log As String = Path.Combine(folder, "DrasaRio.log")
        WriteIdentifyToLog(log, myDevices(1))
        Console.WriteLine("Identify data logged to " & log)

        stxEngDirectory = folder
        File.WriteAllText(Path.Combine(folder, "password.txt"), "Secret1") ' the stand-in drive's password
        Console.WriteLine("Password ""Secret1"" verified: {0}", VerifyPassword(myDevices(1).Serial, "Secret1", 0, False))
    End Sub
End Module
