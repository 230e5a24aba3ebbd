Imports System.Configuration

Namespace My
    ''' <summary>
    ''' The user's choices, kept between runs in the user's configuration file.
    ''' </summary>
    Friend NotInheritable Class MySettings
        Inherits ApplicationSettingsBase

        ''' <summary>
        ''' One shared instance is wrapped by Synchronized, so access from several threads goes
        ''' through a lock, and My.Settings hands out this same object.
        ''' </summary>
        Public Shared ReadOnly Property [Default] As MySettings = CType(Synchronized(New MySettings), MySettings)

        ' Minutes without input until the computer sleeps.
        <UserScopedSetting(), DefaultSettingValue("15")> Public Property timeout As Integer
            Get
                ' Each key string must equal its property name, or the indexer finds no such
                ' setting and throws.
                Return CType(Me("timeout"), Integer)
            End Get
            Set(ByVal value As Integer)
                ' Setters change the value only in memory; it reaches the user's configuration
                ' file only when Save is called.
                Me("timeout") = value
            End Set
        End Property

        ''' <summary>
        ''' The default text "Suspend" is converted to the PowerState enum by name when the setting
        ''' is first read.
        ''' </summary>
        <UserScopedSetting(), DefaultSettingValue("Suspend")> Public Property standbymode As PowerState
            Get
                Return CType(Me("standbymode"), PowerState)
            End Get
            Set(ByVal value As PowerState)
                Me("standbymode") = value
            End Set
        End Property

        ' Program names without ".exe", separated by '|'.
        <UserScopedSetting(), DefaultSettingValue("")> Public Property processes As String
            Get
                Return CType(Me("processes"), String)
            End Get
            Set(ByVal value As String)
                Me("processes") = value
            End Set
        End Property

        ''' <summary>
        ''' The default is the string "False", which is converted to Boolean on first read.
        ''' </summary>
        <UserScopedSetting(), DefaultSettingValue("False")> Public Property notinfullscreen As Boolean
            Get
                Return CType(Me("notinfullscreen"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("notinfullscreen") = value
            End Set
        End Property
    End Class

    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings As MySettings
            Get
                ' Every caller gets the same Default instance and so sees the same values.
                Return MySettings.Default
            End Get
        End Property
    End Module
End Namespace
