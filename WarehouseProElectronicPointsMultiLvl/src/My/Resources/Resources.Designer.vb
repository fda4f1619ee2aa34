Option Strict On
Option Explicit On

' The project's resources: the play / pause images of ShowWarning's countdown button (blank placeholders).
Namespace My.Resources

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("WarehouseProElectronicPointsMultiLvl.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property Start_icon() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Start_icon"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Pause_Pressed_icon() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Pause_Pressed_icon"), System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
