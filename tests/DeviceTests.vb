Imports System.Drawing
Imports System.Windows.Forms
Imports Xunit

Public Class DeviceTests
    <Fact>
    Public Sub DidTestAbortSeesParserErrorsAndAborts()
        ' Text such as a parser error or a user abort is expected to count as an aborted test, an
        ' ordinary result is not, and Nothing must return False rather than throw.
        Assert.True(didTestAbort("Parser Error at line 3"))
        Assert.True(didTestAbort("Test Abort by user"))
        Assert.False(didTestAbort("Short DST passed"))
        Assert.False(didTestAbort(Nothing))
    End Sub

    <Fact>
    Public Sub IsRMATestKnowsTheTestsThatCount()
        ' Only some test names count: Long DST and SMART do, Butterfly does not.
        Assert.True(IsRMATest(New deviceStruct With {.CurrentTest = "Long DST"}))
        Assert.True(IsRMATest(New deviceStruct With {.CurrentTest = "SMART"}))
        Assert.False(IsRMATest(New deviceStruct With {.CurrentTest = "Butterfly"}))
    End Sub

    <Fact>
    Public Sub FdeLookUpsFindDrivesBySerial()
        ' Only indexes 1 to 3 are searched. A1 has FDE support and security enabled, B2 only FDE
        ' support, and C3 only security. So GetSerialNumberOfFDEDrives is expected to need both
        ' flags, while GetFDEBiosDrivesSN needs only fdeSupported. Cast lets the returned
        ' collections compare as strings. GetDeviceIndexBySN gives the table index, 2 for B2, and
        ' -1 when no serial matches.
        deviceCount = 3
        myDevices(1) = New deviceStruct With {.Serial = "A1", .fdeSupported = True, .ATAdeviceInfo = New ATAdeviceInfoStruct With {.SecurityEnabled = True}}
        myDevices(2) = New deviceStruct With {.Serial = "B2", .fdeSupported = True}
        myDevices(3) = New deviceStruct With {.Serial = "C3", .ATAdeviceInfo = New ATAdeviceInfoStruct With {.SecurityEnabled = True}}
        Assert.Equal({"A1"}, GetSerialNumberOfFDEDrives().Cast(Of String)())
        Assert.Equal({"A1", "B2"}, GetFDEBiosDrivesSN().Cast(Of String)())
        Assert.Equal(2, GetDeviceIndexBySN("B2"))
        Assert.Equal(-1, GetDeviceIndexBySN("Z9"))
    End Sub

    <Fact>
    Public Sub StatusAndCheckMarkChangeTheDevicesRow()
        ' Both controls sit on row 2, matching DisplayRow: the check box in column 0 and the
        ' status label in column 4, where the status functions are expected to look.
        Dim table As New TableLayoutPanel With {.ColumnCount = 5, .RowCount = 3}
        Dim check As New CheckBox With {.Checked = True, .Enabled = False}
        Dim status As New Label
        table.Controls.Add(check, 0, 2)
        table.Controls.Add(status, 4, 2)
        Dim drive As New deviceStruct With {.DisplayRow = 2, .CurrentTest = "Short DST"}

        UpDateStatus(drive, "Running", table)
        Assert.Equal("Running", status.Text)
        Assert.Equal(Color.Black, status.ForeColor)
        ' AppendToStatus is expected to rebuild the text from CurrentTest, giving "Short DST -
        ' Passed" rather than adding to "Running", and to take the given colour. UpDateCheckMark
        ' then clears and enables the box.
        AppendToStatus(drive, " - Passed", Color.Green, table)
        Assert.Equal("Short DST - Passed", status.Text)
        Assert.Equal(Color.Green, status.ForeColor)
        UpDateCheckMark(drive, table)
        Assert.False(check.Checked)
        Assert.True(check.Enabled)
    End Sub

    <Fact>
    Public Sub DrawLineDrawsFromOneCoordinateToAnother()
        ' An angle of 90 should land 8 units straight below the centre, at (10, 18), since Y grows
        ' downward; the precision of 3 decimals allows for rounding in the trigonometry.
        Dim centre As New PointF(10, 10)
        Dim below As PointF = GetCoordinate(centre, 8, 90)
        Assert.Equal(10, below.X, 3)
        Assert.Equal(18, below.Y, 3)
        ' With width 3, the vertical line from (10,10) to (10,18) covers its midpoint (10,14),
        ' while (3,14), seven pixels to the left, keeps the new bitmap's zero ARGB.
        Using picture As New Bitmap(20, 20), graphics As Graphics = Graphics.FromImage(picture)
            DrawLine(graphics, centre, below, Color.Red, 3)
            Assert.Equal(Color.Red.ToArgb(), picture.GetPixel(10, 14).ToArgb())
            Assert.Equal(0, picture.GetPixel(3, 14).ToArgb())
        End Using
    End Sub
End Class
