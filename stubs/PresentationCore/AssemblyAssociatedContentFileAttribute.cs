// Stand-in for WPF's PresentationCore, which Mono doesn't have: only the assembly attribute that
// 001_Bifocals/src/AssemblyInfo.cs names. Nothing reads it, so it takes the path and keeps nothing.
using System.Reflection;

[assembly: AssemblyVersion("4.0.0.0")]

namespace System.Windows.Resources
{
    [AttributeUsage(AttributeTargets.Assembly, AllowMultiple = true)]
    public sealed class AssemblyAssociatedContentFileAttribute : Attribute
    {
        public AssemblyAssociatedContentFileAttribute(string relativeContentFilePath) { }
    }
}
