Public Module JK_Funkcje

    ''' <summary>
    ''' Lets the window repaint and answer the user during long loops.
    ''' </summary>
    Public Sub oo()
        Application.DoEvents()
    End Sub

    Public Sub JK_Redukuj_Pamiec()
        GC.Collect()
        GC.WaitForPendingFinalizers()
    End Sub

    ''' <summary>
    ''' Tells the user that a long job runs (True: busy cursor) or has ended (False).
    ''' </summary>
    Public Sub JK_Powiedz(ByVal pPracuje As Boolean)
        Cursor.Current = IIf(pPracuje, Cursors.WaitCursor, Cursors.Default)
        Application.UseWaitCursor = pPracuje
    End Sub

End Module
