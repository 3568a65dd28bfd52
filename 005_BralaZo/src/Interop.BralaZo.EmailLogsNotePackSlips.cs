/*
 * Declares COM interfaces through which .NET code calls an unmanaged component's note object and
 * its email log and pack slip collections. The runtime's COM interop supplies every member, so the
 * order of members and their DispIds must match the component's layout. The two collection
 * interfaces expose the COM enumerator so that foreach works over them.
 */
namespace BralaZo
{
    using global::System;
    using global::System.Runtime.CompilerServices;
    using global::System.Runtime.InteropServices;
    using global::System.Diagnostics;
    using global::System.Collections;

    [Guid("C8358AA2-1009-4E2D-A567-8248F34BB13F")]
    [TypeLibType(4304)]
    [ComImport]
    public interface _clsEmailLogs : IEnumerable
    {
        /// <summary>
        /// DispId -4 is the standard new-enum member. The custom marshaler wraps the returned COM
        /// IEnumVARIANT as a .NET IEnumerator, and new hides IEnumerable.GetEnumerator so that
        /// foreach reaches this marshaled version.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(-4)]
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        new IEnumerator GetEnumerator();
    }

    [TypeLibType(4304)]
    [ComImport]
    [Guid("C1EB9843-9844-4FAF-AD57-2CC7EF04F8D1")]
    public interface _clsNote
    {
        /// <summary>
        /// The getter and setter of one property share a DispId, and strings cross the boundary as
        /// BSTRs.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        [DispId(1745027083)]
        string get_NoteTypeKey();
        /// <summary>
        /// The value goes by reference with In and Out, so the COM side may change the caller's
        /// variable during the set.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1745027083)]
        void set_NoteTypeKey([In] [Out] [MarshalAs(UnmanagedType.BStr)] ref string p0);
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1745027082)]
        [return: MarshalAs(UnmanagedType.BStr)]
        string get_NoteText();
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1745027082)]
        void set_NoteText([In] [Out] [MarshalAs(UnmanagedType.BStr)] ref string p0);
        [DispId(1745027081)]
        [return: MarshalAs(UnmanagedType.BStr)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        string get_LastModifiedByStaffID();
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1745027081)]
        void set_LastModifiedByStaffID([In] [Out] [MarshalAs(UnmanagedType.BStr)] ref string p0);
        [return: MarshalAs(UnmanagedType.BStr)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1745027075)]
        string get_ReminderStaffID();
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1745027075)]
        void set_ReminderStaffID([In] [Out] [MarshalAs(UnmanagedType.BStr)] ref string p0);
    }

    [Guid("0FA60B53-4854-4CCC-B7DE-452E6A0FC15F")]
    [TypeLibType(4304)]
    [ComImport]
    public interface _clsPackSlips : IEnumerable
    {
        /// <summary>
        /// Every argument is passed by reference and may be changed by the component. sKey is
        /// optional, and the new item comes back as a clsPackSlip interface.
        /// </summary>
        [return: MarshalAs(UnmanagedType.Interface)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1610809345)]
        clsPackSlip Add([In] [Out] [MarshalAs(UnmanagedType.BStr)] ref string PackSlipID, [In] [Out] [MarshalAs(UnmanagedType.BStr)] ref string SlipNo, [In] [Out] ref DateTime SlipDate, [In] [Out] ref short ReceivalType, [In] [Out] [MarshalAs(UnmanagedType.BStr)] [Optional] ref string sKey);
        /// <summary>
        /// The object is marshaled as a VARIANT, so the caller may pass any value a VARIANT can
        /// hold. The caller's variable may be changed on return.
        /// </summary>
        [DispId(1610809346)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        void Remove([In, Out, MarshalAs(UnmanagedType.Struct)] ref object vntIndexKey);
        /// <summary>
        /// TypeLibFuncFlags.FHidden marks this enumerator as hidden, as the standard collection pattern does.
        /// </summary>
        [DispId(-4)]
        [TypeLibFunc(TypeLibFuncFlags.FHidden)]
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType = "System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        [MethodImpl(MethodImplOptions.InternalCall)]
        new IEnumerator GetEnumerator();
    }
}
