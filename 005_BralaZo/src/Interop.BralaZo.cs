/*
 * Declares the managed side of a COM type library so .NET code can receive its events and call its
 * objects. The delegates give event handler signatures, and the four interfaces carry no bodies:
 * each member is marked InternalCall and tagged with a DispId, so the runtime forwards calls to
 * the underlying COM object. Properties appear as get_/set_ method pairs that share one DispId.
 * The two collection interfaces expose GetEnumerator, so foreach can walk the COM collection.
 */
namespace BralaZo
{
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    /// <summary>
    /// ComVisible(false) keeps these delegates out of any type library exported from this assembly.
    /// </summary>
    [ComVisible(false)]
    public delegate void __clsPorder_PurchaseOrderCopyBeforeEventHandler([In, Out] ref bool Cancel);
    [ComVisible(false)]
    public delegate void __clsPorder_PurchaseOrderCopyCompletedEventHandler();
    [ComVisible(false)]
    public delegate void __clsPorder_ReadCompletedEventHandler();
    [ComVisible(false)]
    public delegate void __clsPorder_SaveBeforeEventHandler([In] short WriteHandle, [In, Out] ref bool Cancel);
    [ComVisible(false)]
    public delegate void __clsPorder_SaveCompletedEventHandler();
    [ComVisible(false)]
    public delegate void __clsPorder_SaveFinalBeforeEventHandler([In] short WriteHandle, [In, Out] ref bool Cancel);
    [ComVisible(false)]
    public delegate void __clsPorder_TodoFilterChangedEventHandler();
    [ComVisible(false)]
    public delegate void __clsPorder_UncloseOrderRequestedEventHandler([In, Out] ref bool Cancel);
    [ComVisible(false)]
    public delegate void __clsPorder_ValidateJournalEventHandler([In] short WriteHandle, [In, Out] ref bool Cancel);
    [ComVisible(false)]
    public delegate void __clsPorder_XMLConsumedEventHandler();

    /// <summary>
    /// ComImport makes the runtime build each call from the attributes, and casting a COM object to
    /// this interface fails unless the object supports this Guid.
    /// </summary>
    [ComImport, TypeLibType(0x10d0), Guid("FFC79287-4249-4C02-BC2A-5B2E7940B7F8")]
    public interface _clsCustomSettings : System.Collections.IEnumerable
    {
        /// <summary>
        /// Both accessors share one DispId as COM property pairs do, and the setter takes its value
        /// by ref, so it is marshaled in and back out.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(1745027073)]
        bool get_SupressEvents();
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(1745027073)]
        void set_SupressEvents([In, Out] ref bool p0);

        /// <summary>
        /// DispId -4 is the standard COM enumerator slot, and the custom marshaler wraps the
        /// returned IEnumVARIANT as an IEnumerator; new hides the inherited
        /// IEnumerable.GetEnumerator.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(-4)]
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        new System.Collections.IEnumerator GetEnumerator();
        /// <summary>
        /// Both strings are passed in only, as BSTRs.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x6003000c)]
        void RaiseCustomSettingChangedEvent([In, MarshalAs(UnmanagedType.BStr)] string Key, [In, MarshalAs(UnmanagedType.BStr)] string FieldName);
    }

    /// <summary>
    /// No InterfaceType is given, so the interface defaults to dual and calls go through the
    /// vtable; the member order must match the type library, and reordering members calls the wrong
    /// methods.
    /// </summary>
    [ComImport, Guid("6293370A-7A06-497B-9921-1511D4AED51C"), TypeLibType(0x10d0)]
    public interface _clsDocument
    {
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(1745027087)]
        [return: MarshalAs(UnmanagedType.BStr)]
        string get_DocumentTypeKey();
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(1745027087)]
        void set_DocumentTypeKey([In, Out, MarshalAs(UnmanagedType.BStr)] ref string p0);
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(1745027085)]
        [return: MarshalAs(UnmanagedType.BStr)]
        string get_DocumentDescription();
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(1745027085)]
        void set_DocumentDescription([In, Out, MarshalAs(UnmanagedType.BStr)] ref string p0);
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(1745027084)]
        [return: MarshalAs(UnmanagedType.BStr)]
        string get_PhysicalFileName();
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(1745027084)]
        void set_PhysicalFileName([In, Out, MarshalAs(UnmanagedType.BStr)] ref string p0);
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(1745027083)]
        [return: MarshalAs(UnmanagedType.BStr)]
        string get_FullPhysicalFileName();
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(1745027083)]
        void set_FullPhysicalFileName([In, Out, MarshalAs(UnmanagedType.BStr)] ref string p0);
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(1745027081)]
        [return: MarshalAs(UnmanagedType.BStr)]
        string get_LastModifiedByStaffID();
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(1745027081)]
        void set_LastModifiedByStaffID([In, Out, MarshalAs(UnmanagedType.BStr)] ref string p0);

        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030017)]
        void CleanUp();
    }

    [ComImport, Guid("A4780D14-950A-4FEC-B5C0-D26655120603"), TypeLibType(0x10d0)]
    public interface _clsDocumentType
    {
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030008)]
        void CleanUp();
    }

    [ComImport, Guid("88049986-9995-4843-B924-A30F50A9ED36"), TypeLibType(0x10d0)]
    public interface _clsDocumentTypes : System.Collections.IEnumerable
    {
        /// <summary>
        /// The strings and the bool are passed by ref as BSTR and VARIANT_BOOL, while
        /// LastSavedDateTime goes by value, marshaled by default as a COM DATE.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030006)]
        [return: MarshalAs(UnmanagedType.Interface)]
        clsDocumentType Add([In, Out, MarshalAs(UnmanagedType.BStr)] ref string DocumentTypeRecID, [In, Out, MarshalAs(UnmanagedType.BStr)] ref string Description, [In, Out] ref bool DefaultType, [In] System.DateTime LastSavedDateTime);
        /// <summary>
        /// UnmanagedType.Struct on an object marshals the key as a VARIANT, so any type the COM
        /// side accepts can be passed.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030007)]
        void Remove([In, Out, MarshalAs(UnmanagedType.Struct)] ref object vntIndexKey);
        /// <summary>
        /// DocumentType is passed by reference, and the outcome comes back as a
        /// DocumentTypesReturnCodes value rather than through an exception.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030008)]
        DocumentTypesReturnCodes ReadRecords([In, Out] ref int DocumentType);
        /// <summary>
        /// FHidden hides this member from type library browsers; the enumerator is wrapped by the
        /// same marshaler as in _clsCustomSettings.
        /// </summary>
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        [MethodImpl(MethodImplOptions.InternalCall), TypeLibFunc(TypeLibFuncFlags.FHidden), DispId(-4)]
        new System.Collections.IEnumerator GetEnumerator();
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030009)]
        void CleanUp();
        [DispId(0x6003000a), MethodImpl(MethodImplOptions.InternalCall)]
        void Setup();
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x6003000d)]
        void ClearError();
    }
}
