Namespace My

    ' The user's settings, kept between runs in the user.config of the .NET settings provider.
    Friend NotInheritable Class MySettings
        Inherits ApplicationSettingsBase

        ''' <summary>
        ''' Synchronized wraps the one shared instance so that reads and writes from several threads
        ''' are serialised; My.Settings below returns this same instance.
        ''' </summary>
        Public Shared ReadOnly Property [Default] As MySettings = CType(Synchronized(New MySettings), MySettings)

        ''' <summary>
        ''' The default holds until a value is saved; Reset goes back to it, which the tests use to
        ''' start as a new user.
        ''' </summary>
        <UserScopedSetting(), DefaultSettingValue("False")>
        Public Property settAutoMute As Boolean
            Get
                ' The indexer returns Object, so the stored value is converted here; the provider
                ' parses the default from the attribute's text.
                Return CType(Me("settAutoMute"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("settAutoMute") = value
            End Set
        End Property

        ''' <summary>
        ''' The volume level, 50 for a new user; the tests read it back after Reload, so only saved
        ''' values count there.
        ''' </summary>
        <UserScopedSetting(), DefaultSettingValue("50")>
        Public Property settVolumeSet As Integer
            Get
                Return CType(Me("settVolumeSet"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("settVolumeSet") = value
            End Set
        End Property
    End Class

    <HideModuleName()>
    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings As MySettings
            Get
                Return MySettings.Default
            End Get
        End Property
    End Module
End Namespace
