''' <summary>
''' What the program's jobs share: the drives found, the engine's folder and connections, and the script loaded.
''' </summary>
Public Module Globals
    Public fso As Object = CreateObject("Scripting.FileSystemObject")
    Public configFile As Object
    Public myDevices(32) As deviceStruct ' used from index 1 to deviceCount
    Public deviceCount As Integer
    Public stxEngDirectory As String
    Public myPipes As New PipePool
    Public logging As Boolean
    Public runTimeFile As New List(Of String)
    Public fdepassword As String
    Public KeyScanCodes(0 To 44) As KeyScanCode
End Module
