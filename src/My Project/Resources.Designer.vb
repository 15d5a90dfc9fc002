Namespace My.Resources

    'Strongly typed access to the images in My Project\Resources.resx.
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("TTManager.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property NewDocumentHS() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("NewDocumentHS"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Web() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Web"), System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
