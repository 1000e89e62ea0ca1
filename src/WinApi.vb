''' <summary>
''' Memory housekeeping after large images are let go.
''' </summary>
Public Module WinApi

    ''' <summary>
    ''' Frees what the garbage collector can of the process's memory; with WaitForFinalizers the
    ''' finalizers run too and a second collection takes what they released.
    ''' </summary>
    Public Sub FlushRAM(ByVal WaitForFinalizers As Boolean)
        GC.Collect()
        If WaitForFinalizers Then
            GC.WaitForPendingFinalizers()
            GC.Collect()
        End If
    End Sub

End Module
