' The strongly typed resources of RallaNix, as the resource designer writes them.
Namespace My.Resources
    <Global.System.Diagnostics.DebuggerNonUserCode(), Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module Resources
        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("RallaNix.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        ''' <summary>
        ''' The vendor's logo that frmNag shows when the product has none of its own.
        ''' </summary>
        Friend ReadOnly Property logo() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("logo"), Global.System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
