/*
 * Declares a hidden dual dispatch interface for a filter object. It has a 16-bit FilterNo property
 * whose getter and setter share one DispId, and a Show method whose result comes back as a VARIANT
 * mapped to object.
 */
namespace DorlaZa
{
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    [ComImport, Guid("D002A94F-D313-46F0-9774-0EBE7C7C5200"), TypeLibType(TypeLibTypeFlags.FHidden | TypeLibTypeFlags.FDual | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FDispatchable)]
    public interface _Filters
    {
        [DispId(0x68030000), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        short get_FilterNo();
        [DispId(0x68030000), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        void set_FilterNo([In, Out] ref short p0);
        [return: MarshalAs(UnmanagedType.Struct)]
        [DispId(0x60030001), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        object Show();
    }
}
