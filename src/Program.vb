''' <summary>
''' Runs the Windows Forms message loop on a new WinSleeperAppcontext until that context ends it.
''' </summary>
Module Program
    Sub Main()
        Application.Run(New WinSleeperAppcontext)
    End Sub
End Module
