''' <summary>
''' One drive as the engine (stxcon) reports it, and where it stands in the device table.
''' </summary>
Public Structure deviceStruct
    Public Device As Integer
    Public preBoot As Boolean
    Public DisplayRow As Integer
    Public CurrentTest As String
    Public STXInterface As String
    Public Idle As Boolean
    Public Model As String
    Public Serial As String
    Public FWRev As String
    Public IsDalvetia As Boolean
    Public MaxLba As Long
    Public temperature As Integer
    Public poh As Integer
    Public fdeSupported As Boolean
    Public PipeNumber As Integer
    Public Pipe As Object
    Public ATAdeviceInfo As ATAdeviceInfoStruct
    Public SCSIdeviceInfo As SCSIdeviceInfoStruct
End Structure

''' <summary>
''' ATA identify data. smart, hpa, pm, sm, setmax and apm: 0 not supported, 1 supported not enabled, 2 enabled.
''' </summary>
Public Structure ATAdeviceInfoStruct
    Public smart As Integer
    Public hpa As Integer
    Public pm As Integer
    Public sm As Integer
    Public setmax As Integer
    Public apm As Integer
    Public fortyeightbit As Boolean
    Public dm As Boolean
    Public smartst As Boolean
    Public smartel As Boolean
    Public SecurityEnabled As Boolean
End Structure

''' <summary>
''' SCSI inquiry data.
''' </summary>
Public Structure SCSIdeviceInfoStruct
    Public unitSerial As String
    Public unitModel As String
    Public peripheralDeviceType As Integer
    Public productID As String
    Public copyright As String
    Public capacity As Long
    Public blockSize As Integer
    Public hoursSinceDST As Integer
    Public productRevLevel As String
    Public ramdate As String
    Public ramrelease As String
    Public romdate As String
    Public romrelease As String
    Public scsifw As String
End Structure

Public Enum CryptoAction
    ActionEncrypt
    ActionDecrypt
End Enum

''' <summary>
''' A key's scan code, with the character it gives unshifted (KeysByte0) and shifted (KeysByte1).
''' </summary>
Public Structure KeyScanCode
    Public ScanCode As Integer
    Public KeysByte0 As Char
    Public KeysByte1 As Char
End Structure
