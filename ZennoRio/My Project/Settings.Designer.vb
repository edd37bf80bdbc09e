Namespace My

    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Private Shared addedHandler As Boolean
        Private Shared ReadOnly addedHandlerLockObject As New Object

        ''' <summary>Saves the settings when the application framework shuts down, as SaveMySettingsOnExit asks.</summary>
        Private Shared Sub AutoSaveSettings(ByVal sender As Global.System.Object, ByVal e As Global.System.EventArgs)
            If My.Application.SaveMySettingsOnExit Then My.Settings.Save()
        End Sub

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                If Not addedHandler Then
                    SyncLock addedHandlerLockObject
                        If Not addedHandler Then
                            AddHandler My.Application.Shutdown, AddressOf AutoSaveSettings
                            addedHandler = True
                        End If
                    End SyncLock
                End If
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property ParsingDBFilePath() As Global.System.String
            Get
                Return CType(Me("ParsingDBFilePath"), Global.System.String)
            End Get
            Set(ByVal value As Global.System.String)
                Me("ParsingDBFilePath") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property TxScriptFilePath() As Global.System.String
            Get
                Return CType(Me("TxScriptFilePath"), Global.System.String)
            End Get
            Set(ByVal value As Global.System.String)
                Me("TxScriptFilePath") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property RxScriptFilePath() As Global.System.String
            Get
                Return CType(Me("RxScriptFilePath"), Global.System.String)
            End Get
            Set(ByVal value As Global.System.String)
                Me("RxScriptFilePath") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property J1939FilePath() As Global.System.String
            Get
                Return CType(Me("J1939FilePath"), Global.System.String)
            End Get
            Set(ByVal value As Global.System.String)
                Me("J1939FilePath") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property WindowConfig() As Global.System.String
            Get
                Return CType(Me("WindowConfig"), Global.System.String)
            End Get
            Set(ByVal value As Global.System.String)
                Me("WindowConfig") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property PGNViewRxMsgsTab() As Global.System.Boolean
            Get
                Return CType(Me("PGNViewRxMsgsTab"), Global.System.Boolean)
            End Get
            Set(ByVal value As Global.System.Boolean)
                Me("PGNViewRxMsgsTab") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property LogInVectorFormat() As Global.System.Boolean
            Get
                Return CType(Me("LogInVectorFormat"), Global.System.Boolean)
            End Get
            Set(ByVal value As Global.System.Boolean)
                Me("LogInVectorFormat") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("True")>
        Public Property SendECUInfoRequests() As Global.System.Boolean
            Get
                Return CType(Me("SendECUInfoRequests"), Global.System.Boolean)
            End Get
            Set(ByVal value As Global.System.Boolean)
                Me("SendECUInfoRequests") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property SendPropECUCalRequests() As Global.System.Boolean
            Get
                Return CType(Me("SendPropECUCalRequests"), Global.System.Boolean)
            End Get
            Set(ByVal value As Global.System.Boolean)
                Me("SendPropECUCalRequests") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("10000")>
        Public Property MaxRxMsgCount() As Global.System.Int64
            Get
                Return CType(Me("MaxRxMsgCount"), Global.System.Int64)
            End Get
            Set(ByVal value As Global.System.Int64)
                Me("MaxRxMsgCount") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("True")>
        Public Property StartEngineWarningEnabled() As Global.System.Boolean
            Get
                Return CType(Me("StartEngineWarningEnabled"), Global.System.Boolean)
            End Get
            Set(ByVal value As Global.System.Boolean)
                Me("StartEngineWarningEnabled") = value
            End Set
        End Property

    End Class

    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.ZennoRio.My.MySettings
            Get
                Return Global.ZennoRio.My.MySettings.Default
            End Get
        End Property

    End Module

End Namespace
