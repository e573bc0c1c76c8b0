Option Strict On
Option Explicit On

Namespace My.Resources

    ''' <summary>
    ''' The project's resources. The picture beside the settings is not in this code, so its
    ''' property gives a blank placeholder.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Friend ReadOnly Property servizio_di_configurazione_configurazione_servizio_dedicato_alla_configurazione_del_vostro_impianto_effettuata_prima_della_spedi_jpg() As Global.System.Drawing.Bitmap
            Get
                Return New Global.System.Drawing.Bitmap(1, 1)
            End Get
        End Property
    End Module
End Namespace
