/*
 * Declares a local COM interface for an Outlook folder that the runtime treats as equivalent to
 * the interop type with the same GUID. It exposes only the subfolder collection and the name.
 */
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Outlook
{
    [Guid("00063006-0000-0000-C000-000000000046")]
    [TypeIdentifier]
    [ComImport]
    public interface MAPIFolder
    {
        /// <summary>
        /// These dispatch IDs must match Outlook's own so that late-bound calls reach the right
        /// member.
        /// </summary>
        [DispId(8451)]
        Folders Folders
        {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(8451)]
            [return: MarshalAs(UnmanagedType.Interface)]
            get;
        }

        [DispId(12289)]
        string Name
        {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(12289)]
            [return: MarshalAs(UnmanagedType.BStr)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(12289)]
            [param: In]
            [param: MarshalAs(UnmanagedType.BStr)]
            set;
        }
    }
}
