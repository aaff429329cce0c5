Namespace My.Resources

    '''<summary>The project's strongly typed resources, read from Reporteador.Resources.</summary>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("Reporteador.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property Excel() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Excel"), Global.System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
