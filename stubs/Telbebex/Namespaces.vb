' Stand-in for the Warehouse Pro vendor library: namespaces the parts import without using a type from them.

Namespace Telbebex.Common.Help
    Friend Class HelpNamespace
    End Class
End Namespace

Namespace Telbebex.WarehousePro
    Friend Class WarehouseProNamespace
    End Class
End Namespace

Namespace Telbebex.CommonLibrary
    Friend Class CommonLibraryNamespace
    End Class
End Namespace

Namespace Telbebex.MsgBox
    Friend Class MsgBoxNamespace
    End Class
End Namespace

Namespace Telbebex.DBObject
    Friend Class DBObjectNamespace
    End Class
End Namespace

Namespace Telbebex.DBObject.Translation
    Friend Class TranslationNamespace
    End Class
End Namespace

Namespace Telbebex.WarehouseProtocol
    Friend Class WarehouseProtocolNamespace
    End Class
End Namespace

Namespace Telbebex.WHProCentralSetup
    Friend Class WHProCentralSetupNamespace
    End Class
End Namespace

Namespace Telbebex.DBUtils.MSAccessUtils
    Friend Class MSAccessUtilsNamespace
    End Class
End Namespace

Namespace TelbebexDatabaseLayer
    Friend Class TelbebexDatabaseLayerNamespace
    End Class
End Namespace

Namespace TelbebexDatabase
    Friend Class TelbebexDatabaseNamespace
    End Class
End Namespace

Namespace TelbebexDatabase.Objects
    Friend Class ObjectsNamespace
    End Class
End Namespace

Namespace TelbebexDataAccess
    Friend Class TelbebexDataAccessNamespace
    End Class
End Namespace

Namespace TelbebexDataClasses
    Friend Class TelbebexDataClassesNamespace
    End Class
End Namespace

Namespace TelbebexOperationClasses
    Friend Class TelbebexOperationClassesNamespace
    End Class
End Namespace

Namespace TelbebexRO
    Friend Class TelbebexRONamespace
    End Class
End Namespace
