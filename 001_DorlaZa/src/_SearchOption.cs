/*
 * Declares a hidden dual interface with one method, AddColumn. It passes the title and display
 * format as BSTRs, and the data type, width percent and return order as 16-bit values, all
 * input-only.
 */
namespace DorlaZa
{
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    [ComImport, Guid("DE84BF9D-E08A-467F-AAC6-70EC60A08141"), TypeLibType(TypeLibTypeFlags.FHidden | TypeLibTypeFlags.FDual | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FDispatchable)]
    public interface _SearchOption
    {
        [DispId(0x60030000), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        void AddColumn([MarshalAs(UnmanagedType.BStr), In] string Title, [In] short DataType, [MarshalAs(UnmanagedType.BStr), In] string DisplayFormat, [In] short WidthPercent, [In] short ReturnOrder);
    }
}
