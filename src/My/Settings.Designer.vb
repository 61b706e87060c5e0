Option Strict On
Option Explicit On


Namespace My

    Partial Friend NotInheritable Class MySettings

        ''' <summary>
        ''' The drive or folder of the last category search, shown again in the start window's
        ''' drive box.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(), _
         Global.System.Configuration.DefaultSettingValueAttribute("C:\")> _
        Public Property Laufwerk() As String
            Get
                Return CType(Me("Laufwerk"), String)
            End Get
            Set(ByVal value As String)
                Me("Laufwerk") = value
            End Set
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.My.MySettings
            Get
                Return Global.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
