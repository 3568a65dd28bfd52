/*
 * Declares a hidden dual interface whose only member is the default property Value, held as a
 * VARIANT.
 */
namespace DorlaZa
{
    using System;
    using System.Reflection;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    [ComImport, Guid("3536166D-452C-4DB9-BC93-04FE5596DC7D"), TypeLibType(TypeLibTypeFlags.FHidden | TypeLibTypeFlags.FDual | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FDispatchable), DefaultMember("Value")]
    public interface _ResultSetCols
    {
        [return: MarshalAs(UnmanagedType.Struct)]
        [DispId(0), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        object get_Value();
        /// <summary>
        /// let_Value and set_Value share DispId 0 and are told apart by the kind of call. Let
        /// assigns a plain value, while set assigns an object reference.
        /// </summary>
        [DispId(0), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        void let_Value([MarshalAs(UnmanagedType.Struct), In] ref object Value);
        [DispId(0), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        void set_Value([MarshalAs(UnmanagedType.Struct), In] ref object Value);
    }
}
