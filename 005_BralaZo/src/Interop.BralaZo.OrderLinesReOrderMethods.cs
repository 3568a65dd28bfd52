/*
 * Declares COM-imported dual interfaces for order line objects, their collection, a reorder-method
 * record and its collection, and a sales order line. Each property appears as a get_/set_ method
 * pair sharing one DispId. Strings cross as BSTRs, and setters take their value by reference. The
 * two collection interfaces extend IEnumerable and map the COM enumerator onto IEnumerator, so
 * callers can walk them with foreach. The interfaces hold no state: each call passes through the
 * runtime's COM wrapper to the object behind it, and declaration order fixes each method's vtable
 * slot.
 */
namespace BralaZo
{
    using System;
    using System.Collections;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    /// <summary>
    /// The Guid is the interface ID the runtime asks for through QueryInterface when a COM object
    /// is cast to this type, so it must match the interface the object implements. FDual lets
    /// callers bind late through IDispatch by DispId or early through the vtable. Early binding
    /// depends on member order, so adding, removing or reordering members here breaks calls.
    /// </summary>
    [Guid("83077ED3-81DF-473A-876F-D3B2B4FA4AF5")]
    [TypeLibType(TypeLibTypeFlags.FHidden | TypeLibTypeFlags.FDual | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FDispatchable)]
    [ComImport]
    public interface _clsPorderLine
    {
        /// <summary>
        /// A getter and its setter share one DispId, so late-bound callers see one property. In C#
        /// they stay plain methods, so code calls get_InvoiceLineID() rather than reading a
        /// property.
        /// </summary>
        [SpecialName]
        [DispId(0x6803003F)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        string get_InvoiceLineID();

        /// <summary>
        /// With ref plus In and Out, the string is marshalled to the object as a BSTR. Whatever the
        /// object leaves in it is copied back into the caller's variable, so the variable may
        /// change after the call.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x6803003F)]
        [SpecialName]
        void set_InvoiceLineID([In, Out, MarshalAs(UnmanagedType.BStr)] ref string p0);

        /// <summary>
        /// Quantities and amounts travel as 8-byte doubles, so sums such as 0.1 + 0.2 are not
        /// exact. Compare them with a tolerance rather than ==.
        /// </summary>
        [DispId(0x6803003C)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [SpecialName]
        double get_QuantityAllocated();

        [SpecialName]
        [DispId(0x6803003C)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        void set_QuantityAllocated([In, Out] ref double p0);

        [DispId(0x6803003A)]
        [SpecialName]
        [MethodImpl(MethodImplOptions.InternalCall)]
        double get_FXTotal();

        [SpecialName]
        [DispId(0x6803003A)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        void set_FXTotal([In, Out] ref double p0);

        /// <summary>
        /// The setters in this interface follow the same by-reference pattern as set_InvoiceLineID,
        /// so a numeric argument can also be overwritten on return.
        /// </summary>
        [DispId(0x68030028)]
        [SpecialName]
        [MethodImpl(MethodImplOptions.InternalCall)]
        double get_LineGross();

        [MethodImpl(MethodImplOptions.InternalCall)]
        [SpecialName]
        [DispId(0x68030028)]
        void set_LineGross([In, Out] ref double p0);

        [DispId(0x68030026)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [SpecialName]
        double get_LineTotal();

        [SpecialName]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x68030026)]
        void set_LineTotal([In, Out] ref double p0);

        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x68030024)]
        [SpecialName]
        [return: MarshalAs(UnmanagedType.BStr)]
        string get_OrderLineKey();

        [DispId(0x68030024)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [SpecialName]
        void set_OrderLineKey([In, Out, MarshalAs(UnmanagedType.BStr)] ref string p0);

        [MethodImpl(MethodImplOptions.InternalCall)]
        [SpecialName]
        [DispId(0x68030023)]
        [return: MarshalAs(UnmanagedType.BStr)]
        string get_POClassID();

        [DispId(0x68030023)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [SpecialName]
        void set_POClassID([In, Out, MarshalAs(UnmanagedType.BStr)] ref string p0);

        /// <summary>
        /// The getter and setter share DispId 0x68030022. Keep any new accessor pair on one shared
        /// DispId in the same way.
        /// </summary>
        [SpecialName]
        [DispId(0x68030022)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        double get_CurrencyRateUsed();

        [DispId(0x68030022)]
        [SpecialName]
        [MethodImpl(MethodImplOptions.InternalCall)]
        void set_CurrencyRateUsed([In, Out] ref double p0);

        [DispId(0x68030021)]
        [SpecialName]
        [MethodImpl(MethodImplOptions.InternalCall)]
        double get_HomeSuppliersCost();

        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x68030021)]
        [SpecialName]
        void set_HomeSuppliersCost([In, Out] ref double p0);

        [DispId(0x68030020)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [SpecialName]
        [return: MarshalAs(UnmanagedType.BStr)]
        string get_JobConnectorID();

        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x68030020)]
        [SpecialName]
        void set_JobConnectorID([In, Out, MarshalAs(UnmanagedType.BStr)] ref string p0);

        [SpecialName]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x6803001F)]
        [return: MarshalAs(UnmanagedType.BStr)]
        string get_JobCostID();

        [SpecialName]
        [DispId(0x6803001F)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        void set_JobCostID([In, Out, MarshalAs(UnmanagedType.BStr)] ref string p0);

        /// <summary>
        /// Returned as a 16-bit short, so values outside -32768 to 32767 cannot be carried.
        /// </summary>
        [SpecialName]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x6803001E)]
        short get_TaxInc();

        [DispId(0x6803001E)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [SpecialName]
        void set_TaxInc([In, Out] ref short p0);

        [SpecialName]
        [DispId(0x6803001D)]
        [return: MarshalAs(UnmanagedType.BStr)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        string get_TaxID();

        [DispId(0x6803001D)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [SpecialName]
        void set_TaxID([In, Out, MarshalAs(UnmanagedType.BStr)] ref string p0);

        [DispId(0x6803001C)]
        [SpecialName]
        [return: MarshalAs(UnmanagedType.BStr)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        string get_IN_TransferID();

        [DispId(0x6803001C)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [SpecialName]
        void set_IN_TransferID([In, Out, MarshalAs(UnmanagedType.BStr)] ref string p0);

        [SpecialName]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x6803001B)]
        [return: MarshalAs(UnmanagedType.BStr)]
        string get_IN_CentralWarehouseID();

        [DispId(0x6803001B)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [SpecialName]
        void set_IN_CentralWarehouseID([In, Out, MarshalAs(UnmanagedType.BStr)] ref string p0);

        [SpecialName]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        [DispId(0x6803001A)]
        string get_ClassDescription();

        [DispId(0x6803001A)]
        [SpecialName]
        [MethodImpl(MethodImplOptions.InternalCall)]
        void set_ClassDescription([In, Out, MarshalAs(UnmanagedType.BStr)] ref string p0);

        [SpecialName]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        [DispId(0x68030019)]
        string get_ClassificationID();

        [DispId(0x68030019)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [SpecialName]
        void set_ClassificationID([In, Out, MarshalAs(UnmanagedType.BStr)] ref string p0);

        /// <summary>
        /// DeliveryDays is also a short. Adding days to it in C# promotes the sum to int, so a cast
        /// back to short is needed before passing it to set_DeliveryDays.
        /// </summary>
        [DispId(0x68030018)]
        [SpecialName]
        [MethodImpl(MethodImplOptions.InternalCall)]
        short get_DeliveryDays();

        [MethodImpl(MethodImplOptions.InternalCall)]
        [SpecialName]
        [DispId(0x68030018)]
        void set_DeliveryDays([In, Out] ref short p0);

        [DispId(0x68030017)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [SpecialName]
        double get_OrderUnits();

        [SpecialName]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x68030017)]
        void set_OrderUnits([In, Out] ref double p0);

        [DispId(0x68030016)]
        [SpecialName]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        string get_HistoryText_Comment();

        [SpecialName]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x68030016)]
        void set_HistoryText_Comment([In, Out, MarshalAs(UnmanagedType.BStr)] ref string p0);

        /// <summary>
        /// DateTime crosses COM as an OLE Automation DATE, which carries no time zone. The value
        /// returned here has Kind Unspecified, so don't treat it as UTC or local without a
        /// conversion.
        /// </summary>
        [DispId(0x68030015)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [SpecialName]
        DateTime get_LastSavedDateTime();

        [DispId(0x68030015)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [SpecialName]
        void set_LastSavedDateTime([In, Out] ref DateTime p0);

        /// <summary>
        /// The line number is a short. A count past 32767 wraps when cast down in unchecked code.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x68030014)]
        [SpecialName]
        short get_OrderLineNo();

        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x68030014)]
        [SpecialName]
        void set_OrderLineNo([In, Out] ref short p0);

        [MethodImpl(MethodImplOptions.InternalCall)]
        [SpecialName]
        [DispId(0x68030013)]
        short get_DecimalPlaces();

        [DispId(0x68030013)]
        [SpecialName]
        [MethodImpl(MethodImplOptions.InternalCall)]
        void set_DecimalPlaces([In, Out] ref short p0);

        [DispId(0x68030012)]
        [SpecialName]
        [MethodImpl(MethodImplOptions.InternalCall)]
        double get_Delivered();

        [SpecialName]
        [DispId(0x68030012)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        void set_Delivered([In, Out] ref double p0);

        /// <summary>
        /// Unlike get_LastSavedDateTime, this comes back as a VARIANT boxed in object. An empty
        /// VARIANT arrives as null and a VARIANT null as DBNull.Value, so test the type before
        /// casting to DateTime.
        /// </summary>
        [SpecialName]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x68030011)]
        [return: MarshalAs(UnmanagedType.Struct)]
        object get_DeliveryDate();

        /// <summary>
        /// The ref object is sent as a VARIANT and may be replaced by whatever VARIANT the object
        /// leaves in it.
        /// </summary>
        [SpecialName]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x68030011)]
        void set_DeliveryDate([In, MarshalAs(UnmanagedType.Struct), Out] ref object p0);

        [DispId(0x68030010)]
        [SpecialName]
        [MethodImpl(MethodImplOptions.InternalCall)]
        double get_FxAmount();

        [DispId(0x68030010)]
        [SpecialName]
        [MethodImpl(MethodImplOptions.InternalCall)]
        void set_FxAmount([In, Out] ref double p0);

        [DispId(0x6803000F)]
        [SpecialName]
        [MethodImpl(MethodImplOptions.InternalCall)]
        double get_HomeLandedCost();

        [SpecialName]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x6803000F)]
        void set_HomeLandedCost([In, Out] ref double p0);

        [SpecialName]
        [DispId(0x6803000E)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        double get_Allocated();

        [SpecialName]
        [DispId(0x6803000E)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        void set_Allocated([In, Out] ref double p0);
    }

    /// <summary>
    /// Extending IEnumerable lets foreach walk the lines. Items arrive typed as object and must be
    /// cast by the caller to whatever interface they need.
    /// </summary>
    [ComImport]
    [Guid("57A38FD1-AC77-48B0-BC7D-5CAF1F77E595")]
    [TypeLibType(TypeLibTypeFlags.FHidden | TypeLibTypeFlags.FDual | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FDispatchable)]
    public interface _clsPorderLines : IEnumerable
    {
        /// <summary>
        /// The outcome is reported as a LinesReturnCodes value, so callers must inspect it. A
        /// failing HRESULT from the object still surfaces as a COMException, because the signature
        /// is not marked PreserveSig.
        /// </summary>
        [DispId(0x60030007)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        LinesReturnCodes CalculateTotalCubic();

        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x60030008)]
        LinesReturnCodes CalculateTotalWeight();

        /// <summary>
        /// Key is passed in only, as a BSTR. The bool result is marshalled from a VARIANT_BOOL,
        /// where zero is false and any other value is true.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x6003000B)]
        bool Exists([In, MarshalAs(UnmanagedType.BStr)] string Key);

        /// <summary>
        /// DispId -4 is the standard new-enum member. The custom marshaler wraps the IEnumVARIANT
        /// the object returns in an IEnumerator. The new keyword hides IEnumerable.GetEnumerator,
        /// so foreach reaches this call. FHidden keeps it out of type library browsers.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [TypeLibFunc(TypeLibFuncFlags.FHidden), DispId(-4)]
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        new IEnumerator GetEnumerator();
    }

    /// <summary>
    /// This interface has three string properties, each as a get_/set_ pair. Like the others, their
    /// DispIds and declaration order must stay as declared for both binding styles to work.
    /// </summary>
    [ComImport]
    [Guid("10C6F123-DE2C-4377-A434-966E8B799640")]
    [TypeLibType(TypeLibTypeFlags.FHidden | TypeLibTypeFlags.FDual | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FDispatchable)]
    public interface _clsReOrderMethod
    {
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x68030002)]
        [SpecialName]
        [return: MarshalAs(UnmanagedType.BStr)]
        string get_SPName();

        /// <summary>
        /// The ref string may come back altered by the object, exactly as with the line setters.
        /// </summary>
        [DispId(0x68030002)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [SpecialName]
        void set_SPName([In, MarshalAs(UnmanagedType.BStr), Out] ref string p0);

        [MethodImpl(MethodImplOptions.InternalCall)]
        [SpecialName]
        [DispId(0x68030001)]
        [return: MarshalAs(UnmanagedType.BStr)]
        string get_SPDescription();

        [DispId(0x68030001)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [SpecialName]
        void set_SPDescription([In, Out, MarshalAs(UnmanagedType.BStr)] ref string p0);

        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x68030000)]
        [SpecialName]
        [return: MarshalAs(UnmanagedType.BStr)]
        string get_LineKey();

        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x68030000)]
        [SpecialName]
        void set_LineKey([In, MarshalAs(UnmanagedType.BStr), Out] ref string p0);
    }

    /// <summary>
    /// The enumerator is the only member, so through this interface the collection can be walked
    /// but not indexed, counted or searched by key.
    /// </summary>
    [ComImport]
    [Guid("92DAF3B2-5510-4906-8E02-BA87D960145C")]
    [TypeLibType(TypeLibTypeFlags.FHidden | TypeLibTypeFlags.FDual | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FDispatchable)]
    public interface _clsReOrderMethods : IEnumerable
    {
        /// <summary>
        /// This member works the same way as _clsPorderLines.GetEnumerator: the marshaler turns the
        /// IEnumVARIANT into an IEnumerator, and Current yields object.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(-4), TypeLibFunc(TypeLibFuncFlags.FHidden)]
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        new IEnumerator GetEnumerator();
    }

    /// <summary>
    /// The DispIds here start at the same values as _clsReOrderMethod's. That is harmless because
    /// DispIds are scoped per interface. InvoiceLineID has 0x68030002 here but 0x6803003F on
    /// _clsPorderLine, so late-bound lookups must use the right interface.
    /// </summary>
    [TypeLibType(TypeLibTypeFlags.FHidden | TypeLibTypeFlags.FDual | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FDispatchable)]
    [Guid("21A31E6D-4A41-4629-AA1A-EE24F25B7AE2")]
    [ComImport]
    public interface _clsSalesOrderLine
    {
        [MethodImpl(MethodImplOptions.InternalCall)]
        [SpecialName]
        [return: MarshalAs(UnmanagedType.BStr)]
        [DispId(0x68030004)]
        string get_PartNo();

        /// <summary>
        /// Attribute order inside the brackets has no effect: [Out, In] marshals the same as [In,
        /// Out].
        /// </summary>
        [SpecialName]
        [DispId(0x68030004)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        void set_PartNo([Out, In, MarshalAs(UnmanagedType.BStr)] ref string p0);

        [SpecialName]
        [DispId(0x68030003)]
        [return: MarshalAs(UnmanagedType.BStr)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        string get_PartID();

        [DispId(0x68030003)]
        [SpecialName]
        [MethodImpl(MethodImplOptions.InternalCall)]
        void set_PartID([In, Out, MarshalAs(UnmanagedType.BStr)] ref string p0);

        [SpecialName]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        [DispId(0x68030002)]
        string get_InvoiceLineID();

        [MethodImpl(MethodImplOptions.InternalCall)]
        [SpecialName]
        [DispId(0x68030002)]
        void set_InvoiceLineID([Out, In, MarshalAs(UnmanagedType.BStr)] ref string p0);

        /// <summary>
        /// Qty is a double, like the quantities on _clsPorderLine, so the same tolerance caution
        /// applies when comparing it.
        /// </summary>
        [SpecialName]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x68030001)]
        double get_Qty();

        [SpecialName]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x68030001)]
        void set_Qty([Out, In] ref double p0);

        [SpecialName]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x68030000)]
        [return: MarshalAs(UnmanagedType.BStr)]
        string get_BackOrderID();

        /// <summary>
        /// This setter is the last member of the interface and occupies the final vtable slot. New
        /// members belong after it, so earlier slots keep their positions.
        /// </summary>
        [DispId(0x68030000)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [SpecialName]
        void set_BackOrderID([Out, In, MarshalAs(UnmanagedType.BStr)] ref string p0);
    }
}
