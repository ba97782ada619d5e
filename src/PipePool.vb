''' <summary>
''' Running engine connections, numbered from 1, each either lent out or free.
''' </summary>
Public Class PipePool
    Private ReadOnly pipes As New List(Of SpawnCLR.SpawnApp)
    Private ReadOnly lent As New List(Of Boolean)

    ''' <summary>
    ''' Lends a free connection, starting the engine when none is free: sets spawn to it and returns its number.
    ''' </summary>
    Public Function GetAvailablePipe(ByRef spawn As Object) As Integer
        For i = 0 To pipes.Count - 1
            If Not lent(i) Then
                lent(i) = True
                spawn = pipes(i)
                Return i + 1
            End If
        Next
        Dim engine As New SpawnCLR.SpawnApp
        engine.Launch(stxEngDirectory & "\stxcon.exe /legacyconsole /v 2 /s 512", stxEngDirectory)
        pipes.Add(engine)
        lent.Add(True)
        spawn = engine
        Return pipes.Count
    End Function

    Public Sub FreePipe(ByVal number As Integer)
        If number >= 1 And number <= pipes.Count Then lent(number - 1) = False
    End Sub
End Class
