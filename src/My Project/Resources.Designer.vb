Namespace My.Resources

    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("BrateTra.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property dialogBG1() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("dialogBG1"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property dialogBG2() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("dialogBG2"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property dialogBG21() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("dialogBG21"), Global.System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
