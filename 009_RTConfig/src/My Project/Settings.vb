Option Strict On
Option Explicit On

Namespace My

    ''' <summary>Gives My.Settings the settings class that Settings.Designer.vb declares.</summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module MySettingsProperty

        ''' <summary>
        ''' My.Settings keeps no state of its own: each use goes through
        ''' Global.RTConfig.Settings.Default, so callers read and change whatever object that
        ''' returns.
        ''' </summary>
        Friend ReadOnly Property Settings() As Global.RTConfig.Settings
            Get
                Return Global.RTConfig.Settings.Default
            End Get
        End Property
    End Module
End Namespace
