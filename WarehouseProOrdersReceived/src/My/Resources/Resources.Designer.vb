'------------------------------------------------------------------------------
' The part's own resources: report layouts and templates it writes out. The originals are not
' in the repository, so each file under My/Resources is a blank placeholder.
'------------------------------------------------------------------------------

Option Strict On
Option Explicit On

Namespace My.Resources

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("WarehouseProOrdersReceived.WarehouseProOrdersReceived.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property PrintDocBG() As Byte()
            Get
                Return CType(ResourceManager.GetObject("PrintDocBG"), Byte())
            End Get
        End Property

        Friend ReadOnly Property PrintDocEN() As Byte()
            Get
                Return CType(ResourceManager.GetObject("PrintDocEN"), Byte())
            End Get
        End Property

        Friend ReadOnly Property PrintDocRU() As Byte()
            Get
                Return CType(ResourceManager.GetObject("PrintDocRU"), Byte())
            End Get
        End Property

        Friend ReadOnly Property PrintDocRO() As Byte()
            Get
                Return CType(ResourceManager.GetObject("PrintDocRO"), Byte())
            End Get
        End Property

    End Module
End Namespace
