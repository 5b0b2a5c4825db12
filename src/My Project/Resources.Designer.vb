Namespace My.Resources

    'Strongly-typed access to the images in My Project\Resources.resx.
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("JK_ImportVAT_Patron.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property IMPORTUJ() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("IMPORTUJ"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property PIORUN() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("PIORUN"), System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
