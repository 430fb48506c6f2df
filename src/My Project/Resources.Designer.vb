Namespace My.Resources
    'Recursos del programa: las marcas de test correcto (verde) y erróneo (rojo), incrustadas
    'desde la carpeta Resources.
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources
        Private Function Imagen(nombre As String) As Global.System.Drawing.Bitmap
            Return New Global.System.Drawing.Bitmap(GetType(Resources).Assembly.GetManifestResourceStream(nombre & ".png"))
        End Function

        Friend ReadOnly Property check_verde() As Global.System.Drawing.Bitmap
            Get
                Return Imagen("check_verde")
            End Get
        End Property

        Friend ReadOnly Property check_rojo() As Global.System.Drawing.Bitmap
            Get
                Return Imagen("check_rojo")
            End Get
        End Property
    End Module
End Namespace
