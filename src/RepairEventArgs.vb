' Event data carrying a serial number string plus two public Boolean flags that event handlers can
' set.
Imports System.Windows.Forms
Imports System.Windows.Forms.DialogResult
Imports VAIOCare.Utilities
Imports System.Threading.Thread
Public Class RepairEventArgs
    Inherits EventArgs
    Public serialNum As String
    Public dialogResult As Boolean
    Public noRepair As Boolean
    ''' <summary>
    ''' Only the serial is stored here, so both flags start False until code assigns them.
    ''' </summary>
    Public Sub New(ByVal serial As String)
        serialNum = serial
    End Sub
End Class
