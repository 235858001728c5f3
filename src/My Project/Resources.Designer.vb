Option Strict On
Option Explicit On

Namespace My.Resources

    ''' <summary>The strongly typed resources of Resources.resx.</summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then resourceMan = New Global.System.Resources.ResourceManager("devSip.Resources", GetType(Resources).Assembly)
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property telephone16() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("telephone16"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property telephone_ico() As Global.System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("telephone_ico"), Global.System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property telephone_png() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("telephone_png"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property busy() As Global.System.IO.UnmanagedMemoryStream
            Get
                Return ResourceManager.GetStream("busy")
            End Get
        End Property

        Friend ReadOnly Property ringback() As Global.System.IO.UnmanagedMemoryStream
            Get
                Return ResourceManager.GetStream("ringback")
            End Get
        End Property

        Friend ReadOnly Property ringing() As Global.System.IO.UnmanagedMemoryStream
            Get
                Return ResourceManager.GetStream("ringing")
            End Get
        End Property

        Friend ReadOnly Property waiting() As Global.System.IO.UnmanagedMemoryStream
            Get
                Return ResourceManager.GetStream("waiting")
            End Get
        End Property

        Friend ReadOnly Property Tick16() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Tick16"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Cross16() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Cross16"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property License16() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("License16"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Unlicense16() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Unlicense16"), Global.System.Drawing.Bitmap)
            End Get
        End Property

    End Module

End Namespace
