Imports System.Configuration

Namespace My

    ''' <summary>
    ''' The server's settings, kept per user so that Save keeps them from one start to the next.
    ''' </summary>
    Friend NotInheritable Class MySettings
        Inherits ApplicationSettingsBase

        ''' <summary>
        ''' Default is the single shared instance, wrapped by Synchronized so that calls from
        ''' several threads go through one lock; values changed on it last beyond this run only once
        ''' Save is called.
        ''' </summary>
        Public Shared ReadOnly Property [Default] As MySettings = Synchronized(New MySettings())

        <UserScopedSetting(), DefaultSettingValue("True")>
        Public Property FirstRun As Boolean
            Get
                ' Each key string must match its property's name exactly, because
                ' ApplicationSettingsBase finds the setting by the name of the property that
                ' carries the attribute; the indexer returns Object, which is converted to the
                ' property's type on return.
                Return Me("FirstRun")
            End Get
            Set(value As Boolean)
                Me("FirstRun") = value
            End Set
        End Property

        ''' <summary>
        ''' Autorun and IsPasswordEnabled start as False until the user changes and saves them.
        ''' </summary>
        <UserScopedSetting(), DefaultSettingValue("False")>
        Public Property Autorun As Boolean
            Get
                Return Me("Autorun")
            End Get
            Set(value As Boolean)
                Me("Autorun") = value
            End Set
        End Property

        <UserScopedSetting(), DefaultSettingValue("False")>
        Public Property IsPasswordEnabled As Boolean
            Get
                Return Me("IsPasswordEnabled")
            End Get
            Set(value As Boolean)
                Me("IsPasswordEnabled") = value
            End Set
        End Property

        ''' <summary>
        ''' The password is kept as an ordinary string setting in the user's configuration, like
        ''' every other value here.
        ''' </summary>
        <UserScopedSetting(), DefaultSettingValue("")>
        Public Property Password As String
            Get
                Return Me("Password")
            End Get
            Set(value As String)
                Me("Password") = value
            End Set
        End Property

        ''' <summary>
        ''' The updates count starts at zero on a first run.
        ''' </summary>
        <UserScopedSetting(), DefaultSettingValue("0")>
        Public Property updates As Integer
            Get
                Return Me("updates")
            End Get
            Set(value As Integer)
                Me("updates") = value
            End Set
        End Property

        ''' <summary>
        ''' Port is held as text and defaults to "5000", so callers have to convert it to a number
        ''' themselves.
        ''' </summary>
        <UserScopedSetting(), DefaultSettingValue("5000")>
        Public Property Port As String
            Get
                Return Me("Port")
            End Get
            Set(value As String)
                Me("Port") = value
            End Set
        End Property

        ''' <summary>
        ''' posX and posY are stored as Double and both default to 0.
        ''' </summary>
        <UserScopedSetting(), DefaultSettingValue("0")>
        Public Property posX As Double
            Get
                Return Me("posX")
            End Get
            Set(value As Double)
                Me("posX") = value
            End Set
        End Property

        <UserScopedSetting(), DefaultSettingValue("0")>
        Public Property posY As Double
            Get
                Return Me("posY")
            End Get
            Set(value As Double)
                Me("posY") = value
            End Set
        End Property

        ''' <summary>
        ''' The three cursor settings are strings; the working and busy cursors follow the same
        ''' pattern.
        ''' </summary>
        <UserScopedSetting(), DefaultSettingValue("")>
        Public Property defaultCur As String
            Get
                Return Me("defaultCur")
            End Get
            Set(value As String)
                Me("defaultCur") = value
            End Set
        End Property

        <UserScopedSetting(), DefaultSettingValue("")>
        Public Property defaultWorkingCur As String
            Get
                Return Me("defaultWorkingCur")
            End Get
            Set(value As String)
                Me("defaultWorkingCur") = value
            End Set
        End Property

        <UserScopedSetting(), DefaultSettingValue("")>
        Public Property defaultBusyCur As String
            Get
                Return Me("defaultBusyCur")
            End Get
            Set(value As String)
                Me("defaultBusyCur") = value
            End Set
        End Property
    End Class

End Namespace
