// The namespace the logger imports; it holds no types of its own.
namespace JalreTia.Core
{
}
