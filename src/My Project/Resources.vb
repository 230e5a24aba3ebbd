Namespace My.Resources
    ''' <summary>
    ''' The tray icons, embedded in the assembly: clock while active, clock2 while paused.
    ''' </summary>
    Friend Module Resources
        Friend ReadOnly Property clock As Icon
            Get
                Return New Icon(GetType(Resources).Assembly.GetManifestResourceStream("clock.ico"))
            End Get
        End Property

        Friend ReadOnly Property clock2 As Icon
            Get
                Return New Icon(GetType(Resources).Assembly.GetManifestResourceStream("clock2.ico"))
            End Get
        End Property
    End Module
End Namespace
