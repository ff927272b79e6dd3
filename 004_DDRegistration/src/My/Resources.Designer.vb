Option Strict On
Option Explicit On


Namespace My.Resources

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("DDRegistration.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property panel_generate() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("panel_generate", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property panel_paste() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("panel_paste", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property panel_register() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("panel_register", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property panel_run() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("panel_run", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
