// The namespaces the part's files import for their data classes, and the JalreTia.Document that
// OneSDataExchange82UKR.cs names. The exchange reads and writes its data through the structs
// nested in the OneSDataExchange82UKR class (Document, Firm, Partner, Item, ...), which take
// precedence over these names inside the class.
namespace TelbebexDataClasses
{
}

namespace TelbebexOperationClasses
{
}

namespace JalreTia
{
    internal class Document
    {
    }
}
