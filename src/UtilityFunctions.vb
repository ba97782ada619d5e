Imports SpawnCLR
Imports System.Drawing
Imports System.IO
Imports System.Security.Cryptography
Imports System.Windows.Forms
Imports VAIOCare.Utilities

''' <summary>
''' Gathers the shared helpers of a drive-testing front end. Substring tests sort drive model
''' strings into interface families, writers emit script files through the shared configFile and fso
''' objects, and abort routines send commands to a console process to stop running self-tests. Other
''' helpers update the device grid and log files, and load decrypted script text into the shared
''' runTimeFile list. Device data comes from the shared myDevices array, indexed from 1 to
''' deviceCount. runTimeFile must be filled by EncryptOrDecryptFile, DecryptData or DecryptAESData
''' before LoadScriptFileToStxCon sends it, as VerifyPassword does, and IntializeScanCodes must run
''' before TranslateKey searches its table.
''' </summary>
Public Module UtilityFunctions

    ''' <summary>
    ''' Returns the fixed console switches followed by the file name, e.g. "a.txt" gives
    ''' "-legacyconsole /v 2 /s 512 a.txt". With no declared return type, the result is typed
    ''' Object.
    ''' </summary>
    Function BuildCmdLine(ByVal filename As String)
        Return "-legacyconsole /v 2 /s 512 " & filename
    End Function

    ''' <summary>
    ''' InStr returns the 1-based match position, or 0 when the token is absent, and any nonzero
    ''' position counts as True. A hit anywhere in the upper-cased model sets the result, and later
    ''' checks can only add a True, never clear it. Example: "ST3500418AS" contains "ST" at position
    ''' 1 and returns True. A model of Nothing throws on ToUpper.
    ''' </summary>
    Public Function IsDalvetia(ByVal model As String) As Boolean
        Dim myReturn As Boolean
        myReturn = False
        If InStr(model.ToUpper, "ST") Then myReturn = True
        If (InStr(model.ToUpper, "DALVETIA")) Then myReturn = True
        If (InStr(model.ToUpper, "MAXTOR")) Then myReturn = True
        If (InStr(model.ToUpper, "ATLAS")) Then myReturn = True
        If (InStr(model.ToUpper, "FREEAGENT")) Then myReturn = True
        If (InStr(model.ToUpper, "BLACKARMOR")) Then myReturn = True
        If (InStr(model.ToUpper, "ONETOUCH")) Then myReturn = True
        Return myReturn
    End Function
    ''' <summary>
    ''' The text is upper-cased before Contains, so any casing of the checked word matches.
    ''' </summary>
    Public Function IsMaxtor(ByVal text As String) As Boolean
        Dim returnVal As Boolean = False
        If text.ToUpper.Contains("MAXTOR") Then returnVal = True
        Return returnVal
    End Function
    ''' <summary>
    ''' Checks run in order: an ATLAS hit returns False at once, and otherwise any later hit sets
    ''' True. Each token is matched anywhere in the string, not only as a suffix.
    ''' </summary>
    Public Function IsSATA(ByVal model As String) As Boolean
        Dim myReturn As Boolean
        myReturn = False
        ' ATLAS is tested first because that string also contains "AS" and would pass the check
        ' below; IsSCSI claims it instead.
        If (InStr(model.ToUpper, "ATLAS")) Then Return False
        ' An Integer position is combined with a Boolean by bitwise And. Not(...) gives True,
        ' which converts to -1, so the position survives; False converts to 0 and cancels it.
        ' Example: "ST3500418AS" gives 10 And -1 = 10, so True. "X SAS" has "AS" at 4 and "SAS" at
        ' 3, so 4 And 0 = 0 and the flag stays False.
        If (InStr(model.ToUpper, "AS") And Not (InStr(model.ToUpper, "SAS") > 0)) Then myReturn = True
        If (InStr(model.ToUpper, "CS")) Then myReturn = True
        If (InStr(model.ToUpper, "NS")) Then myReturn = True
        If (InStr(model.ToUpper, "OS")) Then myReturn = True
        If (InStr(model.ToUpper, "SCE")) Then myReturn = True
        If (InStr(model.ToUpper, "SV")) Then myReturn = True
        If (InStr(model.ToUpper, "TS")) Then myReturn = True
        If (InStr(model.ToUpper, "XS")) Then myReturn = True
        ' Unlike the checks above, these two compare against the original casing, so only the
        ' exact mixed-case spellings match.
        If (model.Contains("FreeAgent")) Then myReturn = True
        If (model.Contains("Intel Raid")) Then myReturn = True
        Return myReturn
    End Function
    ''' <summary>
    ''' A hit for any of the three tokens marks the model as SCSI. ATLAS lands here, which is why
    ''' IsSATA rejects it first.
    ''' </summary>
    Public Function IsSCSI(ByVal model As String) As Boolean
        Dim myReturn As Boolean
        myReturn = False
        If (InStr(model.ToUpper, "LC")) Then myReturn = True
        If (InStr(model.ToUpper, "LW")) Then myReturn = True
        If (InStr(model.ToUpper, "ATLAS")) Then myReturn = True
        Return myReturn
    End Function
    ''' <summary>
    ''' A single substring test: any "SS" in the upper-cased model returns True.
    ''' </summary>
    Public Function IsSAS(ByVal model As String) As Boolean
        Dim myReturn As Boolean
        myReturn = False
        If (InStr(model.ToUpper, "SS")) Then myReturn = True
        Return myReturn
    End Function
    ''' <summary>
    ''' True when "FC" or "FV" appears anywhere in the upper-cased model.
    ''' </summary>
    Public Function IsFiberChannel(ByVal model As String) As Boolean
        Dim myReturn As Boolean
        myReturn = False
        If (InStr(model.ToUpper, "FC")) Then myReturn = True
        If (InStr(model.ToUpper, "FV")) Then myReturn = True
        Return myReturn
    End Function
    ''' <summary>
    ''' PATA is the fallback and is True only when none of the four other tests match. A model with
    ''' no recognised token, including an empty string where every InStr returns 0, is therefore
    ''' reported as PATA.
    ''' </summary>
    Public Function IsPATA(ByVal model As String) As Boolean
        Dim myReturn As Boolean
        myReturn = False
        If (Not (IsSATA(model)) And Not (IsSCSI(model)) And Not (IsFiberChannel(model)) And Not (IsSAS(model))) Then myReturn = True
        Return myReturn
    End Function

    ''' <summary>
    ''' Writes a complete script for the console engine through the shared configFile object. The
    ''' order is: a header, handler registrations, the device number, an ident() call, the caller's
    ''' test text, the matching handler removals, and quit(0). The current directory captured on
    ''' entry is put back both after creation and after closing.
    ''' </summary>
    Public Sub BuildScriptFile(ByVal iface As String, ByVal realInterface As String, ByVal d As Integer, ByVal filename As String, ByVal teststring As String)
        Dim cwd As String = My.Computer.FileSystem.CurrentDirectory
        configFile = fso.createtextfile(filename, True)
        My.Computer.FileSystem.CurrentDirectory = cwd
        If configFile Is Nothing Then Exit Sub
        configFile.writeline(vbCrLf)
        configFile.writeline("#clearall;")
        configFile.writeline("use " & iface & ";")
        ' Is compares object identity, not text. This branch runs only when iface is the same
        ' String instance as the "spti" literal, as interned literals are; an equal string built
        ' at run time takes the ATA branch.
        If (iface Is "spti") Then
            configFile.writeline("#include ""SeaToolsScsiErrorHandlers.rss"";")
            configFile.writeline("PushEH(""DiagScsiSenseErrorHandler"" , SeaToolsScsiSenseErrorHandler );")
            configFile.writeline("PushEH(""EHscsi"", SeaToolsSptiErrorHandler );")
            configFile.writeline("PushEH(""DiagScsiTransportErrorHandler"" , SeaToolsScsiTransportErrorHandler );")
        Else
            configFile.writeline("#include ""SeaToolsAtaErrorHandlers.rss"";")
            configFile.writeline("PushEH(""EHata"", SeaToolsAptiErrorHandler );")
            configFile.writeline("PushEH(""DiagAtaTransportErrorHandler"" , SeaToolsAtaTransportErrorHandler );")
        End If
        ' d.ToString gives plain decimal text, e.g. 3 becomes the line d=3;.
        configFile.writeline("d=" & d.ToString & ";")
        configFile.writeline("ident();")
        configFile.writeline(teststring)
        ' The pops mirror the pushes in reverse: SCSI pushes sense, EHscsi and transport, then
        ' pops transport, EHscsi and sense. Keep both lists mirrored when adding a handler.
        If (iface Is "spti") Then
            configFile.writeline("PopEH(""DiagScsiTransportErrorHandler"");")
            configFile.writeline("PopEH(""EHscsi"");")
            configFile.writeline("PopEH(""DiagScsiSenseErrorHandler"");")
        Else
            configFile.writeline("PopEH(""DiagAtaTransportErrorHandler"");")
            configFile.writeline("PopEH(""EHata"");")
        End If
        ' The CRLF after quit(0) terminates the script's last line.
        configFile.writeline("quit(0);" & vbCrLf)
        configFile.Close()
        My.Computer.FileSystem.CurrentDirectory = cwd
    End Sub

    ''' <summary>
    ''' Same layout as BuildScriptFile, but the script carries no #include, PushEH or PopEH lines of
    ''' its own.
    ''' </summary>
    Public Sub BuildScriptFileNoEH(ByVal iface As String, ByVal realInterface As String, ByVal d As Integer, ByVal filename As String, ByVal teststring As String)
        Dim cwd As String = My.Computer.FileSystem.CurrentDirectory
        configFile = fso.createtextfile(filename, True)
        My.Computer.FileSystem.CurrentDirectory = cwd
        If configFile Is Nothing Then Exit Sub
        configFile.writeline(vbCrLf)
        configFile.writeline("#clearall;")
        configFile.writeline("use " & iface & ";")
        configFile.writeline("d=" & d.ToString & ";")
        configFile.writeline("ident();")
        configFile.writeline(teststring)
        configFile.writeline("quit(0);" & vbCrLf)
        configFile.Close()
        My.Computer.FileSystem.CurrentDirectory = cwd
    End Sub

    ''' <summary>
    ''' Overload that also writes the caller's include text, placed after the handler includes and
    ''' pushes and before d is set.
    ''' </summary>
    Public Sub BuildScriptFile(ByVal iface As String, ByVal realInterface As String, ByVal include As String, ByVal d As Integer, ByVal filename As String, ByVal teststring As String)
        Dim cwd As String = My.Computer.FileSystem.CurrentDirectory
        configFile = fso.createtextfile(filename, True)
        My.Computer.FileSystem.CurrentDirectory = cwd
        If configFile Is Nothing Then Exit Sub
        configFile.writeline(vbCrLf)
        configFile.writeline("#clearall;")
        configFile.writeline("use " & iface & ";")

        If (iface Is "spti") Then
            configFile.writeline("#include ""SeaToolsScsiErrorHandlers.rss"";")
            configFile.writeline("PushEH(""DiagScsiSenseErrorHandler"" , SeaToolsScsiSenseErrorHandler );")
            configFile.writeline("PushEH(""EHscsi"", SeaToolsSptiErrorHandler );")
            configFile.writeline("PushEH(""DiagScsiTransportErrorHandler"" , SeaToolsScsiTransportErrorHandler );")
        Else
            configFile.writeline("#include ""SeaToolsAtaErrorHandlers.rss"";")
            configFile.writeline("PushEH(""EHata"", SeaToolsAptiErrorHandler );")
            configFile.writeline("PushEH(""DiagAtaTransportErrorHandler"" , SeaToolsAtaTransportErrorHandler );")
        End If

        ' The include argument is written verbatim on its own line, so the caller must supply
        ' complete script syntax.
        configFile.writeline(include)
        configFile.writeline("d=" & d.ToString & ";")
        configFile.writeline("ident();")
        configFile.writeline(teststring)

        If (iface Is "spti") Then
            configFile.writeline("PopEH(""DiagScsiTransportErrorHandler"");")
            configFile.writeline("PopEH(""EHscsi"");")
            configFile.writeline("PopEH(""DiagScsiSenseErrorHandler"");")
        Else
            configFile.writeline("PopEH(""DiagAtaTransportErrorHandler"");")
            configFile.writeline("PopEH(""EHata"");")
        End If


        configFile.writeline("quit(0);" & vbCrLf)
        configFile.Close()
        My.Computer.FileSystem.CurrentDirectory = cwd 'reset the current directory
    End Sub

    ''' <summary>
    ''' Writes a USB self-test script. It selects spti and declares testDevice and testType from the
    ''' arguments before the include of usbdst.rss, so both declarations precede the included text.
    ''' Example: Device 2 and DSTType 1 give "uint32 testDevice = 2;" and "uint8 testType = 1;".
    ''' </summary>
    Sub BuildUSBDST(ByRef filename As String, ByVal DSTType As Integer, ByVal mydevice As deviceStruct)
        Dim cwd As String = My.Computer.FileSystem.CurrentDirectory
        configFile = fso.createtextfile(filename, True)
        My.Computer.FileSystem.CurrentDirectory = cwd
        If configFile Is Nothing Then Exit Sub

        configFile.writeline(vbCrLf)
        configFile.writeline("#clearall;")
        configFile.writeline("use spti;")
        Dim testDevice As String = "uint32 testDevice = " & mydevice.Device.ToString & ";"
        configFile.writeline(testDevice)
        Dim type As String = "uint8 testType = " & DSTType.ToString & ";"
        configFile.writeline(type)
        configFile.writeline("#include ""usbdst.rss""")
        configFile.writeline("quit(0);" & vbCrLf)
        configFile.Close()
        My.Computer.FileSystem.CurrentDirectory = cwd 'reset the current directory
    End Sub

    ''' <summary>
    ''' Writes a USB verify script whose range depends on the device. start is always 0, and stop is
    ''' 200000 for a preBoot device and 1500000 otherwise. All declarations come before the include
    ''' of usbverify.rss.
    ''' </summary>
    Sub BuildUSBGeneric(ByRef filename As String, ByVal testType As Integer, ByVal myDevice As deviceStruct)
        Dim cwd As String = My.Computer.FileSystem.CurrentDirectory
        configFile = fso.createtextfile(filename, True)
        My.Computer.FileSystem.CurrentDirectory = cwd
        If configFile Is Nothing Then Exit Sub

        configFile.writeline(vbCrLf)
        configFile.writeline("#clearall;")
        configFile.writeline("use spti;")

        Dim dst As String

        Dim testDevice As String = "uint32 testDevice = " & myDevice.Device.ToString & ";"
        configFile.writeline(testDevice)
        Dim start As String = "uint32 start = 0;"
        Dim stop1 As String
        If myDevice.preBoot Then
            stop1 = "uint32 stop = 200000;"
        Else
            stop1 = "uint32 stop = 1500000;"
        End If

        Dim sectors As String
        ' Only a testType of exactly 2 selects MaxLba = 0 with DSTType 2. Every other value,
        ' including 0 or 3, writes MaxLba = stop with DSTType 1. Example: testType 1 on a device
        ' that is not preBoot writes stop = 1500000 followed by MaxLba = stop.
        If testType = 2 Then
            sectors = "MaxLba = 0;"
            dst = "uint32 DSTType = 2;"
        Else
            sectors = "MaxLba = stop;"
            dst = "uint32 DSTType = 1;"
        End If

        configFile.writeline(start)
        configFile.writeline(stop1)
        configFile.writeline(sectors)
        configFile.writeline(dst)
        configFile.writeline("#include ""usbverify.rss""")
        configFile.writeline("quit(0);" & vbCrLf)
        configFile.Close()
        My.Computer.FileSystem.CurrentDirectory = cwd 'reset the current directory
    End Sub

    ''' <summary>
    ''' Writes a minimal USB identify script: interface, testDevice declaration, include of
    ''' usbidentify.rss, and quit. Unlike the other builders, it neither saves nor restores the
    ''' current directory.
    ''' </summary>
    Sub BuildUSBIdentify(ByRef filename As String, ByVal myDevice As deviceStruct)
        configFile = fso.createtextfile(filename, True)
        If configFile Is Nothing Then Exit Sub

        configFile.writeline(vbCrLf)
        configFile.writeline("#clearall;")
        configFile.writeline("use spti;")
        Dim testDevice As String = "uint32 testDevice = " & myDevice.Device.ToString & ";"
        configFile.writeline(testDevice)
        configFile.writeline("#include ""usbidentify.rss""")
        configFile.writeline("quit(0);" & vbCrLf)
        configFile.Close()
    End Sub

    ''' <summary>
    ''' Comparing a String to Nothing with = is true for both Nothing and "", so either returns
    ''' False without calling Contains. Matching is case-sensitive and finds either marker anywhere
    ''' in the text, e.g. "Test Abort at LBA 0" returns True.
    ''' </summary>
    Function didTestAbort(ByVal message As String) As Boolean
        If Not message = Nothing Then
            If message.Contains("Parser Error") Or message.Contains("Abort") Then Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Shows a modal OK-only message box; the call blocks until the user dismisses it.
    ''' </summary>
    Sub DisplayDriveNotSelectedWarning()
        MsgBox("Please select a drive before selecting a test", MsgBoxStyle.OkOnly + MsgBoxStyle.DefaultButton1)
    End Sub

    ''' <summary>
    ''' Looks up the status label in column 4 of the device's DisplayRow and replaces its text. It
    ''' also resets the colour to black and re-applies left alignment, docking and a 280-pixel
    ''' width. CType throws if that cell holds something other than a Label, and an empty cell gives
    ''' Nothing, which fails on the first property set.
    ''' </summary>
    Public Sub UpDateStatus(ByVal device As deviceStruct, ByVal message As String, ByVal tlpDevices As TableLayoutPanel)
        Dim myStatusLabel As Windows.Forms.Label = CType(tlpDevices.GetControlFromPosition(4, device.DisplayRow), Windows.Forms.Label)

        myStatusLabel.Text = message
        myStatusLabel.ForeColor = Color.Black
        myStatusLabel.TextAlign = ContentAlignment.MiddleLeft
        myStatusLabel.Anchor = AnchorStyles.Left
        myStatusLabel.Dock = DockStyle.Left
        myStatusLabel.Width = 280
    End Sub

    ''' <summary>
    ''' The label's previous text is discarded; the new text is the device's CurrentTest followed by
    ''' message, e.g. "Short DST" and " - Passed" give "Short DST - Passed". Colour comes from
    ''' newcolor, and layout is reset as in UpDateStatus.
    ''' </summary>
    Public Sub AppendToStatus(ByVal device As deviceStruct, ByVal message As String, ByVal newcolor As Color, ByVal tlpDevices As TableLayoutPanel)
        Dim myStatusLabel As Windows.Forms.Label = CType(tlpDevices.GetControlFromPosition(4, device.DisplayRow), Windows.Forms.Label)

        myStatusLabel.Text = device.CurrentTest & message
        myStatusLabel.TextAlign = ContentAlignment.MiddleLeft
        myStatusLabel.Anchor = AnchorStyles.Left
        myStatusLabel.Dock = DockStyle.Left
        myStatusLabel.ForeColor = newcolor
        myStatusLabel.Width = 280
    End Sub

    ''' <summary>
    ''' Clears and enables the checkbox in column 0 of the device's row. SetRow then places it on
    ''' the row it already occupies, DisplayRow.
    ''' </summary>
    Public Sub UpDateCheckMark(ByVal device As deviceStruct, ByVal tlpDevices As TableLayoutPanel)
        Dim myCheck As Windows.Forms.CheckBox = CType(tlpDevices.GetControlFromPosition(0, device.DisplayRow), Windows.Forms.CheckBox)
        myCheck.Checked = False
        myCheck.Enabled = True
        tlpDevices.SetRow(myCheck, device.DisplayRow)
    End Sub

    ''' <summary>
    ''' Stops ATA self-tests in two passes. The first pass launches a single console process from
    ''' stxEngDirectory, using the same switches as BuildCmdLine, for the first apti device whose
    ''' CurrentTest contains "DST", then stops. The second pass sends the abort sequence over that
    ''' one process for every such device that is also not Idle.
    ''' </summary>
    Public Sub AbortATADST()
        Dim myShell As Object = Nothing
        Dim launchSuccess As Boolean
        Dim rtString As String

        For i = 1 To deviceCount 'quick way out if you are only using one drive
            ' Is compares references, so only an STXInterface holding the same instance as the
            ' "apti" literal passes. A CurrentTest that is Nothing or empty is skipped before
            ' Contains is reached.
            If Not (myDevices(i).STXInterface Is "apti") Then Continue For
            If myDevices(i).CurrentTest = Nothing Then Continue For
            If Not myDevices(i).CurrentTest.Contains("DST") Then Continue For
            myShell = New SpawnCLR.SpawnApp
            Dim tempStr As String = stxEngDirectory & "\stxcon.exe /legacyconsole /v 2 /s 512"
            launchSuccess = myShell.Launch(tempStr, stxEngDirectory)
            Exit For
        Next i

        ' These filters are the first loop's plus the Idle check, so any device reaching the Write
        ' calls guarantees the first loop launched myShell. When nothing matched, myShell stays
        ' Nothing and no Write is attempted.
        For i = 1 To deviceCount
            If Not (myDevices(i).STXInterface Is "apti") Then Continue For
            If myDevices(i).Idle Then Continue For
            If myDevices(i).CurrentTest = Nothing Then Continue For
            If Not myDevices(i).CurrentTest.Contains("DST") Then Continue For
            ' Each device gets the full sequence in order: clear state, select apti, rescan, set
            ' d, then the fixed cmd28 call, one command per line.
            rtString = "#clearall;" & vbCrLf
            launchSuccess = myShell.Write(rtString)
            rtString = "use apti;" & vbCrLf
            launchSuccess = myShell.Write(rtString)
            rtString = "rescan(false, false);" & vbCrLf     'Scan devices
            launchSuccess = myShell.Write(rtString)
            rtString = "d=" & myDevices(i).Device.ToString & ";" & vbCrLf
            myShell.Write(rtString)
            rtString = "cmd28(212, 0, 127, 79, 194, 224, 176);" & vbCrLf
            launchSuccess = myShell.Write(rtString)
        Next i

        If Not myShell Is Nothing Then
            myShell = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Same two-pass structure as AbortATADST, filtered on the "usb" interface and sending the USB
    ''' command sequence over one launched process.
    ''' </summary>
    Public Sub AbortUSBDST()
        Dim myShell As Object = Nothing
        Dim launchSuccess As Boolean
        Dim rtString As String

        For i = 1 To deviceCount 'quick way out if you are only using one drive, or one at a time
            If Not (myDevices(i).STXInterface Is "usb") Then Continue For
            If myDevices(i).CurrentTest = Nothing Then Continue For
            If Not myDevices(i).CurrentTest.Contains("DST") Then Continue For
            myShell = New SpawnCLR.SpawnApp
            Dim tempStr As String = stxEngDirectory & "\stxcon.exe /legacyconsole /v 2 /s 512"
            launchSuccess = myShell.Launch(tempStr, stxEngDirectory)
            Exit For
        Next i

        For i = 1 To deviceCount
            If Not (myDevices(i).STXInterface Is "usb") Then Continue For
            If myDevices(i).Idle Then Continue For
            If myDevices(i).CurrentTest = Nothing Then Continue For
            If Not myDevices(i).CurrentTest.Contains("DST") Then Continue For
            rtString = "#clearall;" & vbCrLf
            launchSuccess = myShell.Write(rtString)
            rtString = "use spti;" & vbCrLf
            launchSuccess = myShell.Write(rtString)
            ' ScanUSB(); and SelectUSBDrive(...) are written without a CRLF, so they join the
            ' following ATANonData call on one console line. For device 2, the text sent is
            ' "ScanUSB();SelectUSBDrive(2);ATANonData(...);" followed by a line break.
            rtString = "ScanUSB();"
            launchSuccess = myShell.Write(rtString)
            rtString = "SelectUSBDrive(" & myDevices(i).Device.ToString & ");"
            launchSuccess = myShell.Write(rtString)
            rtString = "ATANonData(0xb0,0,0xc2,0x4f,127,0,0xd4);" & vbCrLf
            launchSuccess = myShell.Write(rtString)
        Next i

        If Not myShell Is Nothing Then
            myShell = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Stops SCSI self-tests by borrowing a console from the shared myPipes pool instead of
    ''' launching one. Only the first matching spti device causes a pipe to be taken. The Write and
    ''' GetNextLine calls below go through myShell, which is assigned only by being passed to
    ''' GetAvailablePipe.
    ''' </summary>
    Sub AbortSCSIDST()
        Dim myPipe As Integer
        Dim myShell As Object = Nothing
        Dim launchSuccess As Boolean
        Dim rtString As String
        Dim returnCode As String
        For i = 1 To deviceCount
            If Not (myDevices(i).STXInterface Is "spti") Then Continue For
            If myDevices(i).CurrentTest = Nothing Then Continue For
            If Not myDevices(i).CurrentTest.Contains("DST") Then Continue For
            myPipe = myPipes.GetAvailablePipe(myShell)
            Exit For
        Next i

        For i = 1 To deviceCount
            If Not (myDevices(i).STXInterface Is "spti") Then Continue For
            If myDevices(i).Idle Then Continue For
            If myDevices(i).CurrentTest = Nothing Then Continue For
            If Not myDevices(i).CurrentTest.Contains("DST") Then Continue For
            rtString = "#clearall;" & vbCrLf
            launchSuccess = myShell.Write(rtString)
            ' One reply line is read after #clearall before the next command is sent.
            returnCode = myShell.GetNextLine(vbCrLf)
            rtString = "use spti;" & vbCrLf
            launchSuccess = myShell.Write(rtString)
            rtString = "rescan(false, false);" & vbCrLf     'Scan devices
            launchSuccess = myShell.Write(rtString)
            ' A fixed one-second pause follows the rescan, and a 3.5-second pause follows filling
            ' cdb before send. These waits add about 4.5 seconds per matching device.
            System.Threading.Thread.Sleep(1000)
            rtString = "d=" & myDevices(i).Device.ToString & ";" & vbCrLf
            myShell.Write(rtString)
            ' The six cdb bytes set here are the ones the send call below transmits with length 6,
            ' reading into rbuf.
            rtString = "cdb[0]=0x1d; cdb[1]=0x80; cdb[2]=0x00; cdb[3]=0x00; cdb[4]=0x00; cdb[5]=0x00;" & vbCrLf
            launchSuccess = myShell.Write(rtString)
            System.Threading.Thread.Sleep(3500)
            rtString = "send(cdb, 6, XFER_DATA_IN, rbuf, 32, 15, d);" & vbCrLf
            launchSuccess = myShell.Write(rtString)
        Next i

        ' The pipe is freed once, after all devices. If no device matched, myPipe keeps its
        ' default 0, and that value is passed to FreePipe.
        myPipes.FreePipe(myPipe)
    End Sub

    ''' <summary>
    ''' Converts degrees to radians, then offsets the centre by radius times cosine and sine.
    ''' Example: centre (100,100), radius 50 and 90 degrees give pi/2, so X = 100 and Y = 150, which
    ''' is below the centre because screen Y grows downward. The PointF is returned as Object.
    ''' </summary>
    Public Function GetCoordinate(ByVal objCircleCenter As System.Drawing.PointF, _
                        ByVal intRadius As Integer, _
                        ByVal dblAngle As Double)

        '-- Converts an angle to an X,Y coordinate
        Dim objPoint As New System.Drawing.PointF

        dblAngle = ((System.Math.PI * dblAngle) / 180)
        objPoint.X = objCircleCenter.X + (intRadius * System.Math.Cos(dblAngle))
        objPoint.Y = objCircleCenter.Y + (intRadius * System.Math.Sin(dblAngle))

        Return objPoint
    End Function
    ''' <summary>
    ''' Builds a solid brush and a pen of the given width with round start and end caps, draws one
    ''' straight line, then disposes the pen and brush.
    ''' </summary>
    Public Sub DrawLine(ByRef objGraphics As System.Drawing.Graphics, _
                        ByVal objPointOne As System.Drawing.PointF, _
                        ByVal objPointTwo As System.Drawing.PointF, _
                        ByVal objColor As System.Drawing.Color, _
                        ByVal intLineThickness As Integer)


        Dim objBrush As New System.Drawing.SolidBrush(objColor)
        Dim objPen As New System.Drawing.Pen(objBrush, intLineThickness)
        objPen.StartCap = System.Drawing.Drawing2D.LineCap.Round
        objPen.EndCap = System.Drawing.Drawing2D.LineCap.Round

        objGraphics.DrawLine(objPen, objPointOne, objPointTwo)
        objPen.Dispose()
        objBrush.Dispose()

    End Sub

    ''' <summary>
    ''' Appends message to the file as is, creating the file if needed. No line break is added, so
    ''' callers must include their own.
    ''' </summary>
    Sub DebugLog(ByVal filename As String, ByVal message As String)

        My.Computer.FileSystem.WriteAllText(filename, message, True)
    End Sub

    ''' <summary>
    ''' Does nothing unless the shared logging flag is set. A missing log file is first created with
    ''' a header block; then the message, if not empty, is appended with a CRLF. Passing "" writes
    ''' only the header, which WriteIdentifyToLog and WriteInquiryToLog rely on.
    ''' </summary>
    Sub LogToFile(ByVal filename As String, ByVal message As String, ByVal device As deviceStruct)
        If logging = False Then Exit Sub
        Dim cwd As String = My.Computer.FileSystem.CurrentDirectory
        Dim fileExist As Boolean = My.Computer.FileSystem.FileExists(filename)
        If Not fileExist Then
            Try
                ' The first write uses append False, which creates or truncates the file; every
                ' later write appends.
                My.Computer.FileSystem.WriteAllText(filename, "--------------- SeaTools for Windows v", False)
                My.Computer.FileSystem.WriteAllText(filename, My.Application.Info.Version.ToString, True)
                My.Computer.FileSystem.WriteAllText(filename, " ---------------" & vbCrLf, True)
                My.Computer.FileSystem.WriteAllText(filename, Now.ToString & vbCrLf, True)
                Dim tempstring As String
                ' For a usb device, the unit serial and model are written only when non-empty,
                ' since = Nothing is also true for "".
                If device.STXInterface = "usb" And Not device.SCSIdeviceInfo.unitSerial = Nothing Then
                    tempstring = "Unit Serial: " & device.SCSIdeviceInfo.unitSerial & vbCrLf
                    My.Computer.FileSystem.WriteAllText(filename, tempstring, True)
                End If
                If device.STXInterface = "usb" And Not device.SCSIdeviceInfo.unitModel = Nothing Then
                    tempstring = "Unit Model: " & device.SCSIdeviceInfo.unitModel & vbCrLf
                    My.Computer.FileSystem.WriteAllText(filename, tempstring, True)
                End If
                ' For any other interface, the drive model and serial are written without checking
                ' whether they are set.
                If Not device.STXInterface = "usb" Then
                    tempstring = "Model: " & device.Model & vbCrLf
                    My.Computer.FileSystem.WriteAllText(filename, tempstring, True)
                    tempstring = "Serial Number: " & device.Serial & vbCrLf
                    My.Computer.FileSystem.WriteAllText(filename, tempstring, True)
                End If
                ' The outer If guarantees Model is set before ToUpper runs. And evaluates both
                ' operands, so folding this test into the inner condition would still call ToUpper
                ' on Nothing. For a usb device with IsDalvetia set, the drive model and serial
                ' follow the unit details unless Model contains the excluded upper-case word.
                If Not device.SCSIdeviceInfo.unitModel = Nothing And Not device.Model = Nothing Then
                    If device.STXInterface = "usb" And device.IsDalvetia And Not device.Model.ToUpper.Contains("SAMSUNG") Then

                        tempstring = "Model: " & device.Model & vbCrLf
                        My.Computer.FileSystem.WriteAllText(filename, tempstring, True)
                        tempstring = "Serial Number: " & device.Serial & vbCrLf
                        My.Computer.FileSystem.WriteAllText(filename, tempstring, True)
                    End If
                End If


                tempstring = "Firmware Revision: " & device.FWRev & vbCrLf
                My.Computer.FileSystem.WriteAllText(filename, tempstring, True)
            Catch
                MsgBox("Problem logging to file, log not saved", MsgBoxStyle.Information)
            End Try
        End If
        ' A write failure is reported with a message box, and the exception is not passed on to
        ' the caller.
        If Not message = Nothing Then
            Try
                My.Computer.FileSystem.WriteAllText(filename, message & vbCrLf, True)
            Catch
                MsgBox("Problem logging to file, log not saved", MsgBoxStyle.Information, My.Computer.FileSystem.CurrentDirectory.ToString)
            End Try
        End If
        My.Computer.FileSystem.CurrentDirectory = cwd
    End Sub

    ''' <summary>
    ''' Writes ATA identify details, one line per feature, appending to the log. If the file is
    ''' missing, LogToFile is first called with "" to write the header. When logging is off,
    ''' LogToFile returns at once, so these lines go to a file with no header.
    ''' </summary>
    Sub WriteIdentifyToLog(ByVal filename As String, ByVal device As deviceStruct)
        Dim fileExist As Boolean = My.Computer.FileSystem.FileExists(filename)
        If Not fileExist Then LogToFile(filename, "", device)
        Dim tempstring As String
        Dim tempInt As Integer
        ' Each three-way field maps 0 to not supported, 1 to supported but not enabled, and any
        ' other value to supported and enabled.
        If device.ATAdeviceInfo.smart = 0 Then : tempstring = "Smart: Not Supported" & vbCrLf
        ElseIf device.ATAdeviceInfo.smart = 1 Then : tempstring = "Smart: Supported not enabled" & vbCrLf
        Else : tempstring = "Smart: Supported and enabled" & vbCrLf
        End If
        My.Computer.FileSystem.WriteAllText(filename, tempstring, True)

        If device.ATAdeviceInfo.fortyeightbit Then : tempstring = "48-bit Address feature set supported: True" & vbCrLf
        Else : tempstring = "48-bit Address feature set supported: False" & vbCrLf
        End If
        My.Computer.FileSystem.WriteAllText(filename, tempstring, True)

        tempstring = "Max LBA: " & device.MaxLba.ToString & vbCrLf
        My.Computer.FileSystem.WriteAllText(filename, tempstring, True)

        ' Only 0, 1 and 2 are handled for hpa. Any other value leaves tempstring holding the Max
        ' LBA line, which is then written a second time.
        If device.ATAdeviceInfo.hpa = 0 Then : tempstring = "Host Protected Area features: Not Supported" & vbCrLf
        ElseIf device.ATAdeviceInfo.hpa = 1 Then : tempstring = "Host Protected Area features: Supported not enabled" & vbCrLf
        ElseIf device.ATAdeviceInfo.hpa = 2 Then : tempstring = "Host Protected Area features: Supported and enabled" & vbCrLf
        End If
        My.Computer.FileSystem.WriteAllText(filename, tempstring, True)

        If device.ATAdeviceInfo.pm = 0 Then : tempstring = "Mandatory Power Management: Not supported" & vbCrLf
        ElseIf device.ATAdeviceInfo.pm = 1 Then : tempstring = "Mandatory Power Management: Supported Not enabled" & vbCrLf
        Else : tempstring = "Mandatory Power Management: Supported and enabled" & vbCrLf
        End If
        My.Computer.FileSystem.WriteAllText(filename, tempstring, True)

        If device.ATAdeviceInfo.sm = 0 Then : tempstring = "Security Mode: Not Supported" & vbCrLf
        ElseIf device.ATAdeviceInfo.sm = 1 Then : tempstring = "Security Mode: Supported not enabled" & vbCrLf
        Else : tempstring = "Security Mode: Supported and enabled" & vbCrLf
        End If
        My.Computer.FileSystem.WriteAllText(filename, tempstring, True)

        If device.ATAdeviceInfo.setmax = 0 Then : tempstring = "SET MAX security extension: Not Supported" & vbCrLf
        ElseIf device.ATAdeviceInfo.setmax = 1 Then : tempstring = "SET MAX security extension: Supported not enabled" & vbCrLf
        Else : tempstring = "SET MAX security extension: Supported and enabled" & vbCrLf
        End If
        tempstring = "SET MAX security extension: " & device.ATAdeviceInfo.setmax.ToString & vbCrLf

        If device.ATAdeviceInfo.setmax = 0 Then : tempstring = "SET MAX security extension: Not Supported" & vbCrLf
        ElseIf device.ATAdeviceInfo.setmax = 1 Then : tempstring = "SET MAX security extension: Supported not enabled" & vbCrLf
        Else : tempstring = "SET MAX security extension: Supported and enabled" & vbCrLf
        End If
        My.Computer.FileSystem.WriteAllText(filename, tempstring, True)

        If device.ATAdeviceInfo.apm = 0 Then : tempstring = "Advanced Power Managment: Not Supported" & vbCrLf
        ElseIf device.ATAdeviceInfo.apm = 1 Then : tempstring = "Advanced Power Managment: Supported not enabled" & vbCrLf
        Else : tempstring = "Advanced Power Managment: Supported and enabled" & vbCrLf
        End If
        My.Computer.FileSystem.WriteAllText(filename, tempstring, True)

        ' These three fields are written with ToString, so the log shows the raw field value
        ' rather than descriptive words.
        tempstring = "Download Firmware: " & device.ATAdeviceInfo.dm.ToString & vbCrLf
        My.Computer.FileSystem.WriteAllText(filename, tempstring, True)
        tempstring = "SMART self-test supported: " & device.ATAdeviceInfo.smartst.ToString & vbCrLf
        My.Computer.FileSystem.WriteAllText(filename, tempstring, True)
        tempstring = "SMART error logging supported: " & device.ATAdeviceInfo.smartel.ToString & vbCrLf
        My.Computer.FileSystem.WriteAllText(filename, tempstring, True)
        ' Converts Celsius to Fahrenheit, rounded by CInt: 40 gives 104, and 37 gives 98.6, logged
        ' as 99.
        tempInt = CInt(1.8 * device.temperature + 32)
        tempstring = "Drive Temperature(C/F): " & device.temperature & "/" & tempInt.ToString & vbCrLf
        My.Computer.FileSystem.WriteAllText(filename, tempstring, True)
        tempstring = "Power-On Hours: " & device.poh & vbCrLf
        My.Computer.FileSystem.WriteAllText(filename, tempstring, True)
    End Sub

    ''' <summary>
    ''' Writes SCSI inquiry details the same way, creating the header first through LogToFile when
    ''' the file is missing. Zero readings are shown as unknown: hoursSinceDST, poh and temperature
    ''' of 0 are logged as dashes.
    ''' </summary>
    Sub WriteInquiryToLog(ByVal filename As String, ByVal device As deviceStruct)
        Dim fileExist As Boolean = My.Computer.FileSystem.FileExists(filename)
        If Not fileExist Then LogToFile(filename, "", device)
        Dim tempstring As String
        Dim tempInt As Integer

        tempstring = "Peripheral Device Type: " & device.SCSIdeviceInfo.peripheralDeviceType.ToString & vbCrLf
        My.Computer.FileSystem.WriteAllText(filename, tempstring, True)
        tempstring = "Product ID: " & device.SCSIdeviceInfo.productID.ToString & vbCrLf
        My.Computer.FileSystem.WriteAllText(filename, tempstring, True)
        tempstring = "Copyright: " & device.SCSIdeviceInfo.copyright & vbCrLf
        My.Computer.FileSystem.WriteAllText(filename, tempstring, True)
        tempstring = "Capacity (Blocks): " & device.SCSIdeviceInfo.capacity & vbCrLf
        My.Computer.FileSystem.WriteAllText(filename, tempstring, True)
        tempstring = "Block Size (Bytes): " & device.SCSIdeviceInfo.blockSize & vbCrLf
        My.Computer.FileSystem.WriteAllText(filename, tempstring, True)
        If Not device.SCSIdeviceInfo.hoursSinceDST = 0 Then
            tempstring = "Hours Since Last DST: " & device.SCSIdeviceInfo.hoursSinceDST & vbCrLf
        Else
            tempstring = "Hours Since Last DST: ---" & vbCrLf
        End If
        My.Computer.FileSystem.WriteAllText(filename, tempstring, True)
        If Not device.poh = 0 Then
            tempstring = "Power-On Hours: " & device.poh.ToString & vbCrLf
        Else : tempstring = "Power-On Hours: ---" & vbCrLf
        End If
        My.Computer.FileSystem.WriteAllText(filename, tempstring, True)

        tempstring = "Product Revision Level: " & device.SCSIdeviceInfo.productRevLevel & vbCrLf
        My.Computer.FileSystem.WriteAllText(filename, tempstring, True)
        tempstring = "Servo RAM Release Date: " & device.SCSIdeviceInfo.ramdate & vbCrLf
        My.Computer.FileSystem.WriteAllText(filename, tempstring, True)
        tempstring = "Servo RAM Release Number: " & device.SCSIdeviceInfo.ramrelease & vbCrLf
        My.Computer.FileSystem.WriteAllText(filename, tempstring, True)
        tempstring = "Servo ROM Release Date: " & device.SCSIdeviceInfo.romdate & vbCrLf
        My.Computer.FileSystem.WriteAllText(filename, tempstring, True)
        tempstring = "Servo ROM Release Number: " & device.SCSIdeviceInfo.romrelease & vbCrLf
        My.Computer.FileSystem.WriteAllText(filename, tempstring, True)
        tempstring = "SCSI Firmware Release Number: " & device.SCSIdeviceInfo.scsifw & vbCrLf
        My.Computer.FileSystem.WriteAllText(filename, tempstring, True)
        tempstring = "Drive Temperature(C/F): " & device.temperature & vbCrLf
        ' Fahrenheit is computed as in WriteIdentifyToLog, e.g. 45 gives 113, but is only printed
        ' when temperature is nonzero. A reading of exactly 0 prints --/--.
        tempInt = CInt(1.8 * device.temperature + 32)
        If Not device.temperature = 0 Then
            tempstring = "Drive Temperature(C/F): " & device.temperature & "/" & tempInt.ToString & vbCrLf
        Else
            tempstring = "Drive Temperature(C/F): --/--" & vbCrLf
        End If
        My.Computer.FileSystem.WriteAllText(filename, tempstring, True)

    End Sub

    ''' <summary>
    ''' Returns True only for an exact match with one of the five listed test names; anything else,
    ''' including Nothing, returns False. The Boolean is returned as Object.
    ''' </summary>
    Public Function IsRMATest(ByVal mydevice As deviceStruct)
        Dim ct As String = mydevice.CurrentTest
        Select Case ct
            Case "SMART"
                Return True
            Case "Short Generic"
                Return True
            Case "Long Generic"
                Return True
            Case "Short DST"
                Return True
            Case "Long DST"
                Return True
            Case Else
                Return False
        End Select
    End Function
    ''' <summary>
    ''' Encrypts or decrypts a file with RijndaelManaged using the given key and IV. The current
    ''' directory is switched to directory first, so relative file names resolve there, and the
    ''' Finally block restores it on every path. The output is opened and truncated for either
    ''' direction, so decrypting also empties strOutputFile.
    ''' </summary>
    Public Sub EncryptOrDecryptFile(ByVal strInputFile As String, _
        ByVal strOutputFile As String, _
        ByVal bytKey() As Byte, _
        ByVal bytIV() As Byte, _
        ByVal Direction As CryptoAction, _
        ByVal directory As String)

        Dim fsInput As System.IO.FileStream = Nothing
        Dim fsOutput As System.IO.FileStream = Nothing

        Dim cwd As String = My.Computer.FileSystem.CurrentDirectory
        My.Computer.FileSystem.CurrentDirectory = directory
        Try
            fsInput = New System.IO.FileStream(strInputFile, IO.FileMode.Open, IO.FileAccess.Read)
            fsOutput = New System.IO.FileStream(strOutputFile, IO.FileMode.OpenOrCreate, IO.FileAccess.Write)
            fsOutput.SetLength(0)
            ' Dim bytBuffer(4096) creates 4097 bytes because VB takes the upper bound, and each
            ' Read asks for at most 4096.
            Dim bytBuffer(4096) As Byte
            Dim lngBytesProcessed As Long = 0
            Dim lngFileLength As Long = fsInput.Length
            Dim intBytesInCurrentBlock As Integer
            Dim fsEncrypted As System.Security.Cryptography.CryptoStream = Nothing

            Dim lastLine As String

            ' RijndaelManaged keeps its default 128-bit block, so bytIV must be 16 bytes and
            ' bytKey 16, 24 or 32 bytes, or creating the transform throws.
            Dim rijndael As New System.Security.Cryptography.RijndaelManaged

            Select Case Direction
                Case CryptoAction.ActionEncrypt
                    fsEncrypted = New CryptoStream(fsOutput, rijndael.CreateEncryptor(bytKey, bytIV), CryptoStreamMode.Write)
                    ' Loops until the bytes read equal the file length, and only
                    ' intBytesInCurrentBlock bytes are written each time. Example: a 10000-byte
                    ' file takes reads of 4096, 4096 and 1808.
                    Do While lngBytesProcessed < lngFileLength
                        intBytesInCurrentBlock = fsInput.Read(bytBuffer, 0, 4096)
                        fsEncrypted.Write(bytBuffer, 0, intBytesInCurrentBlock)
                        lngBytesProcessed = lngBytesProcessed + intBytesInCurrentBlock
                    Loop
                Case CryptoAction.ActionDecrypt
                    fsEncrypted = New CryptoStream(fsInput, rijndael.CreateDecryptor(bytKey, bytIV), CryptoStreamMode.Read)
                    Dim srDecrypted As New StreamReader(fsEncrypted)
                    Dim strContents As String
                    lastLine = Nothing

                    ' A name containing ".xss" is parsed as script into runTimeFile, using the
                    ' same line rules as DecryptData. Any other file is read line by line into
                    ' fdepassword, so only its last line is kept.
                    If strInputFile.Contains(".xss") Then
                        runTimeFile.Clear()
                        ' Peek returns an Integer and EndOfStream a Boolean. In the comparison,
                        ' True becomes -1, the value Peek returns at the end, and False becomes 0.
                        ' The loop therefore ends at end of stream, or earlier if the next
                        ' character is a NUL.
                        Do Until srDecrypted.Peek = srDecrypted.EndOfStream
                            strContents = srDecrypted.ReadLine()
                            If Not strContents.Contains("//") And strContents.Length > 0 Then
                                If strContents.Contains("#") Then
                                    runTimeFile.Add(strContents & vbCrLf)
                                Else
                                    If EndOfFunction(strContents, lastLine) = True Then
                                        runTimeFile.Add(vbCrLf)
                                        runTimeFile.Add(strContents)
                                    Else
                                        runTimeFile.Add(strContents)
                                    End If
                                End If
                                lastLine = strContents
                            End If
                        Loop
                        runTimeFile.Add(vbCrLf)
                    Else
                        Do Until srDecrypted.Peek = srDecrypted.EndOfStream
                            fdepassword = srDecrypted.ReadLine()
                        Loop
                    End If
            End Select
            ' When encrypting, closing the CryptoStream writes the final padded block and closes
            ' the stream beneath it before fsInput and fsOutput are closed. If Direction is
            ' neither action, fsEncrypted is still Nothing here, and the resulting exception goes
            ' to the general handler.
            fsEncrypted.Close()
            fsInput.Close()
            fsOutput.Close()
        Catch ex1 As Exception When Err.Number = 53
            MsgBox("Please check to make sure the path and filename are correct and if the file exists.", MsgBoxStyle.Exclamation, "Invalid Path or Filename")
        Catch ex2 As Exception
            If fsInput IsNot Nothing Then fsInput.Close()
            If fsOutput IsNot Nothing Then fsOutput.Close()
            Throw
        Finally
            My.Computer.FileSystem.CurrentDirectory = cwd
        End Try
    End Sub
    ''' <summary>
    ''' Decrypts a DES file into runTimeFile after clearing it. Lines containing "//" anywhere are
    ''' dropped whole, as are empty lines, and lines containing "#" are kept with a CRLF. All other
    ''' lines are joined without separators, except that a CRLF is inserted before a function header
    ''' that follows a closing brace. Example: "}" then "void f()" adds "}", a CRLF, and "void f()".
    ''' </summary>
    Public Sub DecryptData(ByVal inName As String, _
                        ByVal desKey() As Byte, _
                        ByVal desIV() As Byte)
        Dim rawLine As String
        runTimeFile.Clear()

        Dim fin As FileStream = New FileStream(inName, FileMode.Open, FileAccess.Read)

        ' DESCryptoServiceProvider takes an 8-byte key and an 8-byte IV, the sizes CreateKey and
        ' CreateIV return.
        Dim des As New DESCryptoServiceProvider()
        Dim decStream As New CryptoStream(fin, _
                        des.CreateDecryptor(desKey, desIV), _
                        CryptoStreamMode.Read)

        Dim sr As StreamReader = _
            New StreamReader(decStream)

        Dim lastLine As String = Nothing
        Try
            Do Until sr.Peek = sr.EndOfStream
                rawLine = sr.ReadLine()
                If Not rawLine.Contains("//") And rawLine.Length > 0 Then
                    If rawLine.Contains("#") Then
                        runTimeFile.Add(rawLine & vbCrLf)
                    Else
                        If EndOfFunction(rawLine, lastLine) = True Then
                            runTimeFile.Add(vbCrLf)
                            runTimeFile.Add(rawLine)
                        Else
                            runTimeFile.Add(rawLine)
                        End If
                    End If
                    ' lastLine is updated only for kept lines, so dropped comments and blank lines
                    ' do not hide a closing brace from EndOfFunction.
                    lastLine = rawLine
                End If
            Loop
            ' A final CRLF ends the last joined line. The input file is closed in Finally even
            ' when reading fails.
            runTimeFile.Add(vbCrLf)
            decStream.Close()
        Finally
            fin.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Replaces runTimeFile with a single entry holding the whole text from
    ''' KeyUtilities.Aes.GetDecryptedContent, without the line filtering DecryptData applies.
    ''' </summary>
    Public Sub DecryptAESData(ByVal inName As String)
        runTimeFile.Clear()
        Dim tempstr As String = KeyUtilities.Aes.GetDecryptedContent(inName)
        runTimeFile.Add(tempstr)
    End Sub

    ''' <summary>
    ''' A line counts as a function header when it starts with one of the five type words and
    ''' contains both parentheses: "uint32 Foo(d)" qualifies, "uint32 x = 5;" does not. The line is
    ''' not trimmed, so leading whitespace prevents a match.
    ''' </summary>
    Private Function StartOfFunction(ByVal line As String)
        If (line.StartsWith("void") Or line.StartsWith("uint32") Or line.StartsWith("ehCode") Or line.StartsWith("char*") Or line.StartsWith("int32")) And (line.Contains("(") And line.Contains(")")) Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Returns False for the first kept line, when lastLine is Nothing. Otherwise it returns True
    ''' only when the previous kept line contained "}" and the current line is a function header.
    ''' </summary>
    Private Function EndOfFunction(ByVal line As String, ByVal lastLine As String)
        If lastLine Is Nothing Then Return False
        If lastLine.Contains("}") And StartOfFunction(line) = True Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Collects the serials of devices that have both fdeSupported and SecurityEnabled set, in
    ''' index order from 1; the list is empty when none qualify.
    ''' </summary>
    Public Function GetSerialNumberOfFDEDrives() As ArrayList
        Dim fde As New ArrayList
        For d = 1 To deviceCount
            If myDevices(d).fdeSupported And myDevices(d).ATAdeviceInfo.SecurityEnabled Then
                fde.Add(myDevices(d).Serial)
            End If
        Next
        Return fde
    End Function

    ''' <summary>
    ''' Converts the password to one byte per character with Asc, hashes those bytes with SHA-512,
    ''' and keeps the first 8 of the 64 digest bytes. An empty password gives a zero-length array
    ''' and so the hash of empty input. An Asc value outside 0 to 255 overflows the Byte conversion.
    ''' </summary>
    Public Function CreateKey(ByVal strPassword As String) As Byte()

        Dim chrData() As Char = strPassword.ToCharArray
        Dim bytSource(chrData.GetUpperBound(0)) As Byte
        Dim bytKey(0 To 7) As Byte
        Dim bHash As Byte()

        For intCounter = 0 To chrData.GetUpperBound(0)
            bytSource(intCounter) = Asc(chrData(intCounter))
        Next

        Dim Sha512 As New SHA512Managed
        bHash = Sha512.ComputeHash(bytSource)

        For intIndex = 0 To 7
            bytKey(intIndex) = bHash(intIndex)
        Next

        Return bytKey

    End Function

    ''' <summary>
    ''' Hashes the same bytes as CreateKey but keeps digest bytes 8 to 15. The same password
    ''' therefore yields a key and an IV from adjacent, non-overlapping slices of one digest.
    ''' </summary>
    Public Function CreateIV(ByVal strPassword As String) As Byte()

        Dim chrData() As Char = strPassword.ToCharArray
        Dim bytSource(chrData.GetUpperBound(0)) As Byte
        Dim bytIV(0 To 7) As Byte
        Dim bHash As Byte()

        For intCounter = 0 To chrData.GetUpperBound(0)
            bytSource(intCounter) = Asc(chrData(intCounter))
        Next

        Dim Sha512 As New SHA512Managed
        bHash = Sha512.ComputeHash(bytSource)

        For intIndex = 8 To 15
            bytIV(intIndex - 8) = bHash(intIndex)
        Next

        Return bytIV

    End Function

    ''' <summary>
    ''' Same scan as GetSerialNumberOfFDEDrives, but keeps every fdeSupported device regardless of
    ''' SecurityEnabled.
    ''' </summary>
    Public Function GetFDEBiosDrivesSN() As ArrayList
        Dim fde As New ArrayList
        For d = 1 To deviceCount
            If myDevices(d).fdeSupported Then
                fde.Add(myDevices(d).Serial)
            End If
        Next
        Return fde
    End Function

    ''' <summary>
    ''' Returns the first index whose Serial equals sn, or -1 when no device matches; duplicate
    ''' serials resolve to the lowest index.
    ''' </summary>
    Public Function GetDeviceIndexBySN(ByVal sn As String) As Integer
        For d = 1 To deviceCount
            If myDevices(d).Serial = sn Then
                Return d
            End If
        Next

        Return -1
    End Function

    ''' <summary>
    ''' Tests a drive password. It takes a console from myPipes into the device's Pipe, selects
    ''' apti, and sends the whole runTimeFile script, which must already be loaded. The password is
    ''' then sent either as scan-code hex pairs or as quoted text. Up to 15 reply lines are read: a
    ''' line containing "100" returns True, and one containing "Fail" returns False.
    ''' </summary>
    Public Function VerifyPassword(ByVal sn As String, ByVal pw As String, ByVal userMaster As Integer, ByVal scanCode As Boolean) As Boolean
        Dim tryCount As Integer
        Dim line As String = Nothing
        Dim tempstring As String
        Dim testCommand As String
        ' An unknown serial gives -1, and indexing myDevices with -1 throws before any command is
        ' sent.
        Dim device As Integer = GetDeviceIndexBySN(sn)

        myDevices(device).PipeNumber = myPipes.GetAvailablePipe(myDevices(device).Pipe)
        myDevices(device).Pipe.write("use apti;" & vbCrLf)
        LoadScriptFileToStxCon(myDevices(device).Pipe)
        testCommand = Nothing
        If scanCode Then
            Dim count As Integer = 0
            myDevices(device).Pipe.write("uchar upw[32];" & vbCrLf)
            myDevices(device).Pipe.write("memset(upw, 0, 32);" & vbCrLf)
            Dim i As Integer
            ' In scan-code mode, pw holds two hex digits per byte: "1E30" writes upw[0] = 0x1E;
            ' and upw[1] = 0x30;. An odd length makes pw(i + 1) index past the end and throw. The
            ' 32-byte upw holds at most 64 hex digits' worth of bytes.
            For i = 0 To pw.Length - 1 Step 2
                tempstring = String.Format("upw[{0}] = 0x{1}{2};" & vbCrLf, count, pw(i), pw(i + 1))
                myDevices(device).Pipe.write(tempstring)
                count += 1
            Next
            testCommand = "TestPassword(" & userMaster.ToString & ",upw);" & vbCrLf
        Else
            ' Text passwords containing a double quote, CR or LF return False without being sent,
            ' since they would break the quoted literal or split the command line.
            If InStr(pw, """") > 0 Or InStr(pw, vbCr) > 0 Or InStr(pw, vbLf) > 0 Then Return False
            testCommand = "TestPasswordText(" & userMaster.ToString & ",""" & pw & """);" & vbCrLf
        End If
        myDevices(device).Pipe.write(testCommand)
        ' With 15 tries and a 250 ms pause after each unmatched line, the wait adds up to about
        ' 3.75 seconds plus the time GetNextLine takes. Running out of tries returns False.
        For tryCount = 0 To 14
            line = myDevices(device).Pipe.GetNextLine(vbCrLf)
            If line.Contains("100") Then Return True
            If line.Contains("Fail") Then Return False
            If line.Contains("Security Count Expired") Then
            End If
            System.Threading.Thread.Sleep(250)
        Next

        Return False
    End Function

    ''' <summary>
    ''' Concatenates every runTimeFile entry in order and sends the result in one Write. An empty
    ''' list leaves tempstring as Nothing, and that is what gets written.
    ''' </summary>
    Public Sub LoadScriptFileToStxCon(ByVal spawn As Object)
        Dim i As Integer = 0
        Dim tempstring As String = Nothing
        For i = 0 To runTimeFile.Count - 1
            tempstring = tempstring & runTimeFile.Item(i)
        Next
        spawn.Write(tempstring)
    End Sub

    ''' <summary>
    ''' Fills entries 0 to 44 of KeyScanCodes, each pairing a scan code with its unshifted character
    ''' in KeysByte0 and its shifted character in KeysByte1. TranslateKey searches exactly these 45
    ''' entries.
    ''' </summary>
    Public Sub IntializeScanCodes()
        KeyScanCodes(0).ScanCode = 2
        KeyScanCodes(0).KeysByte0 = "1"
        KeyScanCodes(0).KeysByte1 = "!"
        KeyScanCodes(1).ScanCode = 3
        KeyScanCodes(1).KeysByte0 = "2"
        KeyScanCodes(1).KeysByte1 = "@"
        KeyScanCodes(2).ScanCode = 4
        KeyScanCodes(2).KeysByte0 = "3"
        KeyScanCodes(2).KeysByte1 = "#"
        KeyScanCodes(3).ScanCode = 5
        KeyScanCodes(3).KeysByte0 = "4"
        KeyScanCodes(3).KeysByte1 = "$"
        KeyScanCodes(4).ScanCode = 6
        KeyScanCodes(4).KeysByte0 = "5"
        KeyScanCodes(4).KeysByte1 = "%"
        KeyScanCodes(5).ScanCode = 7
        KeyScanCodes(5).KeysByte0 = "6"
        KeyScanCodes(5).KeysByte1 = "^"
        KeyScanCodes(6).ScanCode = 8
        KeyScanCodes(6).KeysByte0 = "7"
        KeyScanCodes(6).KeysByte1 = "&"
        KeyScanCodes(7).ScanCode = 9
        KeyScanCodes(7).KeysByte0 = "8"
        KeyScanCodes(7).KeysByte1 = "*"
        KeyScanCodes(8).ScanCode = 10
        KeyScanCodes(8).KeysByte0 = "9"
        KeyScanCodes(8).KeysByte1 = "("
        KeyScanCodes(9).ScanCode = 11
        KeyScanCodes(9).KeysByte0 = "0"
        KeyScanCodes(9).KeysByte1 = ")"
        KeyScanCodes(10).ScanCode = 12
        KeyScanCodes(10).KeysByte0 = "-"
        KeyScanCodes(10).KeysByte1 = "_"
        KeyScanCodes(11).ScanCode = 13
        KeyScanCodes(11).KeysByte0 = "="
        KeyScanCodes(11).KeysByte1 = "+"
        KeyScanCodes(12).ScanCode = 16
        KeyScanCodes(12).KeysByte0 = "q"
        KeyScanCodes(12).KeysByte1 = "Q"
        KeyScanCodes(13).ScanCode = 17
        KeyScanCodes(13).KeysByte0 = "w"
        KeyScanCodes(13).KeysByte1 = "W"
        KeyScanCodes(14).ScanCode = 18
        KeyScanCodes(14).KeysByte0 = "e"
        KeyScanCodes(14).KeysByte1 = "E"
        KeyScanCodes(15).ScanCode = 19
        KeyScanCodes(15).KeysByte0 = "r"
        KeyScanCodes(15).KeysByte1 = "R"
        KeyScanCodes(16).ScanCode = 20
        KeyScanCodes(16).KeysByte0 = "t"
        KeyScanCodes(16).KeysByte1 = "T"
        KeyScanCodes(17).ScanCode = 21
        KeyScanCodes(17).KeysByte0 = "y"
        KeyScanCodes(17).KeysByte1 = "Y"
        KeyScanCodes(18).ScanCode = 22
        KeyScanCodes(18).KeysByte0 = "u"
        KeyScanCodes(18).KeysByte1 = "U"
        KeyScanCodes(19).ScanCode = 23
        KeyScanCodes(19).KeysByte0 = "i"
        KeyScanCodes(19).KeysByte1 = "I"
        KeyScanCodes(20).ScanCode = 24
        KeyScanCodes(20).KeysByte0 = "o"
        KeyScanCodes(20).KeysByte1 = "O"
        KeyScanCodes(21).ScanCode = 25
        KeyScanCodes(21).KeysByte0 = "p"
        KeyScanCodes(21).KeysByte1 = "P"
        KeyScanCodes(22).ScanCode = 26
        KeyScanCodes(22).KeysByte0 = "["
        KeyScanCodes(22).KeysByte1 = "{"
        KeyScanCodes(23).ScanCode = 27
        KeyScanCodes(23).KeysByte0 = "]"
        KeyScanCodes(23).KeysByte1 = "}"
        KeyScanCodes(24).ScanCode = 30
        KeyScanCodes(24).KeysByte0 = "a"
        KeyScanCodes(24).KeysByte1 = "A"
        KeyScanCodes(25).ScanCode = 31
        KeyScanCodes(25).KeysByte0 = "s"
        KeyScanCodes(25).KeysByte1 = "S"
        KeyScanCodes(26).ScanCode = 32
        KeyScanCodes(26).KeysByte0 = "d"
        KeyScanCodes(26).KeysByte1 = "D"
        KeyScanCodes(27).ScanCode = 33
        KeyScanCodes(27).KeysByte0 = "f"
        KeyScanCodes(27).KeysByte1 = "F"
        KeyScanCodes(28).ScanCode = 34
        KeyScanCodes(28).KeysByte0 = "g"
        KeyScanCodes(28).KeysByte1 = "G"
        KeyScanCodes(29).ScanCode = 35
        KeyScanCodes(29).KeysByte0 = "h"
        KeyScanCodes(29).KeysByte1 = "H"
        KeyScanCodes(30).ScanCode = 36
        KeyScanCodes(30).KeysByte0 = "j"
        KeyScanCodes(30).KeysByte1 = "J"
        KeyScanCodes(31).ScanCode = 37
        KeyScanCodes(31).KeysByte0 = "k"
        KeyScanCodes(31).KeysByte1 = "K"
        KeyScanCodes(32).ScanCode = 38
        KeyScanCodes(32).KeysByte0 = "l"
        KeyScanCodes(32).KeysByte1 = "L"
        KeyScanCodes(33).ScanCode = 39
        KeyScanCodes(33).KeysByte0 = ";"
        KeyScanCodes(33).KeysByte1 = ":"
        KeyScanCodes(34).ScanCode = 43
        ' Entry 34 stores "|" as unshifted and "\" as shifted. TranslateKey returns the same code,
        ' 43, for "\" before it reaches the table.
        KeyScanCodes(34).KeysByte0 = "|"
        KeyScanCodes(34).KeysByte1 = "\"
        KeyScanCodes(35).ScanCode = 44
        KeyScanCodes(35).KeysByte0 = "z"
        KeyScanCodes(35).KeysByte1 = "Z"
        KeyScanCodes(36).ScanCode = 45
        KeyScanCodes(36).KeysByte0 = "x"
        KeyScanCodes(36).KeysByte1 = "X"
        KeyScanCodes(37).ScanCode = 46
        KeyScanCodes(37).KeysByte0 = "c"
        KeyScanCodes(37).KeysByte1 = "C"
        KeyScanCodes(38).ScanCode = 47
        KeyScanCodes(38).KeysByte0 = "v"
        KeyScanCodes(38).KeysByte1 = "V"
        KeyScanCodes(39).ScanCode = 48
        KeyScanCodes(39).KeysByte0 = "b"
        KeyScanCodes(39).KeysByte1 = "B"
        KeyScanCodes(40).ScanCode = 49
        KeyScanCodes(40).KeysByte0 = "n"
        KeyScanCodes(40).KeysByte1 = "N"
        KeyScanCodes(41).ScanCode = 50
        KeyScanCodes(41).KeysByte0 = "m"
        KeyScanCodes(41).KeysByte1 = "M"
        KeyScanCodes(42).ScanCode = 51
        KeyScanCodes(42).KeysByte0 = ","
        KeyScanCodes(42).KeysByte1 = "<"
        KeyScanCodes(43).ScanCode = 52
        KeyScanCodes(43).KeysByte0 = "."
        KeyScanCodes(43).KeysByte1 = ">"
        KeyScanCodes(44).ScanCode = 53
        KeyScanCodes(44).KeysByte0 = "/"
        KeyScanCodes(44).KeysByte1 = "?"
    End Sub
    ''' <summary>
    ''' Returns the scan code as hexadecimal text. Backslash gives "2B", a double or single quote
    ''' "28", and space "39". Other characters are matched against both table columns, so "a" and
    ''' "A" both give "1E". Hex adds no leading zero, so "1", with code 2, gives "2". A character
    ''' not found returns 0, which the String return type turns into "0".
    ''' </summary>
    Public Function TranslateKey(ByVal key As Char) As String

        If key = "\" Then
            Return Hex(43)
        End If
        If key = Chr(34) Or key = Chr(39) Then
            Return Hex(40)
        End If
        If key = " " Then
            Return Hex(57)
        End If
        For i As Integer = 0 To 44

            If key = KeyScanCodes(i).KeysByte1 Or key = KeyScanCodes(i).KeysByte0 Then
                Return Hex(KeyScanCodes(i).ScanCode)
            End If
        Next
        Return 0
    End Function
    ''' <summary>
    ''' Encrypts the UTF-8 bytes of data with DES into outName, truncating any existing file first.
    ''' Closing the CryptoStream writes the final padded block and closes fout with it. With the
    ''' default PKCS7 padding, 100 input bytes produce 104 output bytes.
    ''' </summary>
    Public Sub EncryptData(ByVal data As String, _
                        ByVal outName As String, _
                        ByVal desKey() As Byte, _
                        ByVal desIV() As Byte)
        Dim fout As FileStream = New FileStream(outName, FileMode.OpenOrCreate, FileAccess.Write)
        fout.SetLength(0)

        Dim bin() As Byte = System.Text.Encoding.UTF8.GetBytes(data)

        Dim rdlen As Long = 0
        Dim len As Integer

        Dim des As New DESCryptoServiceProvider()
        Dim csEncrypted As New CryptoStream(fout,
                        des.CreateEncryptor(desKey, desIV),
                        CryptoStreamMode.Write)

        Console.WriteLine("Encrypting...")

        len = bin.Length

        csEncrypted.Write(bin, 0, len)
        ' / is floating-point division, so (len / BlockSize) * BlockSize equals len again. For
        ' example, 100 bytes with a 64-bit BlockSize give 100 / 64 * 64 = 100, so rdlen ends up
        ' equal to len.
        rdlen = Convert.ToInt32(rdlen + (len / des.BlockSize) * des.BlockSize)

        Console.WriteLine("Processed {0} bytes, {1} bytes total", len, rdlen)

        csEncrypted.Close()
    End Sub
End Module
