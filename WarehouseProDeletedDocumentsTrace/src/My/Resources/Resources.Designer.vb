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
                    resourceMan = New Global.System.Resources.ResourceManager("WarehouseProDeletedDocumentsTrace.WarehouseProDeletedDocumentsTrace.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property template100_DeletedEditedDocumentsBG() As Byte()
            Get
                Return CType(ResourceManager.GetObject("template100_DeletedEditedDocumentsBG"), Byte())
            End Get
        End Property

        Friend ReadOnly Property template100_DeletedEditedDocumentsEN() As Byte()
            Get
                Return CType(ResourceManager.GetObject("template100_DeletedEditedDocumentsEN"), Byte())
            End Get
        End Property

        Friend ReadOnly Property template100_DeletedEditedDocumentsRU() As Byte()
            Get
                Return CType(ResourceManager.GetObject("template100_DeletedEditedDocumentsRU"), Byte())
            End Get
        End Property

        Friend ReadOnly Property template100_DeletedEditedDocumentsRO() As Byte()
            Get
                Return CType(ResourceManager.GetObject("template100_DeletedEditedDocumentsRO"), Byte())
            End Get
        End Property

    End Module
End Namespace
