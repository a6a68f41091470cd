Option Strict On
Option Explicit On

Namespace My.Resources

    ''' <summary>
    ''' Strongly typed access to My Project\Resources.resx, in the form Visual Basic generates.
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("Mellaria.SAF.SAFGrid.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property _3dots_low() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("_3dots_low"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property arrdown_low() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("arrdown_low"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property window_small() As Global.System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("window_small"), Global.System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property folder() As Global.System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("folder"), Global.System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property folder_open() As Global.System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("folder_open"), Global.System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property folder_open_share() As Global.System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("folder_open_share"), Global.System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property folder_share() As Global.System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("folder_share"), Global.System.Drawing.Icon)
            End Get
        End Property

    End Module

End Namespace
