using System.Reflection;
using System.Runtime.InteropServices;

// Company and product name the program's working folder: <CommonAppData>/Telbebex/UtilityCenter/,
// where GlobalData keeps UtilityCenter.config and the logs.
[assembly: AssemblyTitle("UtilityCenter")]
[assembly: AssemblyDescription("")]
[assembly: AssemblyCompany("Telbebex")]
[assembly: AssemblyProduct("UtilityCenter")]
[assembly: AssemblyCopyright("")]
[assembly: ComVisible(false)]
[assembly: AssemblyVersion("1.0.0.0")]
[assembly: AssemblyFileVersion("1.0.0.0")]
[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("UtilityCenter.Tests")]
