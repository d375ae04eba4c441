' Written by hand in the form the resource designer gives: typed access to Resources.resx.

Namespace My.Resources

    <Global.System.Diagnostics.DebuggerNonUserCode(),
     Global.System.Runtime.CompilerServices.CompilerGenerated(),
     Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("TP_M.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property Alert_33() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Alert_33"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property clock() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("clock"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property CP_09() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("CP_09"), Global.System.Drawing.Bitmap)
            End Get
        End Property

    End Module

End Namespace
