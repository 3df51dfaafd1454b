/*
 * Maps the overwrite-all answer to COM integers: NoToAll is 0 and YesToAll is 1.
 */
namespace SolidEdge.Framework.Interop
{
    using System.Diagnostics.CodeAnalysis;
    using System.Runtime.CompilerServices;

    public enum OverWriteFilesOption
    {
        NoToAll = 0,
        YesToAll = 1,
    }
}
