using System.Reflection;
using System.Runtime.InteropServices;

[assembly: AssemblyAssociatedContentFile("")]
[assembly: AssemblyDescription("")]
[assembly: AssemblyProduct("Bifocals")]
[assembly: AssemblyTitle("Bifocals")]
[assembly: AssemblyVersion("0.5.0.0")]
[assembly: AssemblyFileVersion("0.5.0.0")]
[assembly: ComVisible(false)]
