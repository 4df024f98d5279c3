Namespace My.Resources

    ''' <summary>
    ''' Strongly typed access to the module's images in Resources.resx.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("extPennylane.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property Convert() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Convert"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Options_32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Options_32"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property update_32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("update_32"), System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
