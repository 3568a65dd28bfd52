/*
 * Declares managed proxies for two COM classes from a type library. One is a purchase order line
 * whose data is read and written through paired get_/set_ accessor methods. The other is a
 * collection of such lines that can be enumerated, searched by key, asked to recompute totals, and
 * watched through a LineChanged event. No member here has a managed body: each call is forwarded
 * by the runtime's COM interop layer to the underlying COM object, so behaviour, validation and
 * storage all sit on the COM side. Creating either class with new activates the COM class
 * registered under its Guid.
 */
using System;
using System.Collections;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace BralaZo;

/// <summary>
/// ComImport with this Guid and FCanCreate lets new clsPorderLineClass() create the registered COM
/// object. ClassInterfaceType.None means no class interface is generated, so callers reach these
/// members through _clsPorderLine and clsPorderLine. Signatures and DispIds here must therefore
/// match those interface declarations.
/// </summary>
[ComImport]
[Guid("71BCD058-04B0-4670-885B-601A9A57EFE3")]
[ClassInterface(ClassInterfaceType.None)]
[TypeLibType(TypeLibTypeFlags.FCanCreate)]
public class clsPorderLineClass : _clsPorderLine, clsPorderLine
{
    /// <summary>
    /// Each property is a getter and setter that share one DispId, and the type library joins them
    /// into a single property by that number. Changing the id on only one side breaks the pairing.
    /// The returned string is marshalled from a BSTR.
    /// </summary>
    [MethodImpl(MethodImplOptions.InternalCall)]
    [SpecialName]
    [DispId(1745027135)]
    [return: MarshalAs(UnmanagedType.BStr)]
    public virtual extern string get_InvoiceLineID();

    /// <summary>
    /// The value is passed by ref and marked In and Out, so the COM side receives it and any change
    /// it makes to the argument is copied back into the caller's variable. Pass a local you don't
    /// mind being overwritten.
    /// </summary>
    [MethodImpl(MethodImplOptions.InternalCall)]
    [SpecialName]
    [DispId(1745027135)]
    public virtual extern void set_InvoiceLineID([In][Out][MarshalAs(UnmanagedType.BStr)] ref string p0);

    /// <summary>
    /// Quantities and amounts cross as 8-byte doubles, so a value such as 0.1 is not stored
    /// exactly. Totals built from several lines can differ in their last digits, and comparing them
    /// for exact equality is unreliable.
    /// </summary>
    [MethodImpl(MethodImplOptions.InternalCall)]
    [SpecialName]
    [DispId(1745027132)]
    public virtual extern double get_QuantityAllocated();

    [MethodImpl(MethodImplOptions.InternalCall)]
    [SpecialName]
    [DispId(1745027132)]
    public virtual extern void set_QuantityAllocated([In][Out] ref double p0);

    /// <summary>
    /// Like every setter in this class, set_FXTotal takes its double by ref, so it needs a variable
    /// rather than a literal or expression.
    /// </summary>
    [MethodImpl(MethodImplOptions.InternalCall)]
    [SpecialName]
    [DispId(1745027130)]
    public virtual extern double get_FXTotal();

    [MethodImpl(MethodImplOptions.InternalCall)]
    [SpecialName]
    [DispId(1745027130)]
    public virtual extern void set_FXTotal([In][Out] ref double p0);

    [MethodImpl(MethodImplOptions.InternalCall)]
    [SpecialName]
    [DispId(1745027112)]
    public virtual extern double get_LineGross();

    [MethodImpl(MethodImplOptions.InternalCall)]
    [SpecialName]
    [DispId(1745027112)]
    public virtual extern void set_LineGross([In][Out] ref double p0);

    [MethodImpl(MethodImplOptions.InternalCall)]
    [SpecialName]
    [DispId(1745027110)]
    public virtual extern double get_LineTotal();

    [MethodImpl(MethodImplOptions.InternalCall)]
    [SpecialName]
    [DispId(1745027110)]
    public virtual extern void set_LineTotal([In][Out] ref double p0);

    [MethodImpl(MethodImplOptions.InternalCall)]
    [SpecialName]
    [DispId(1745027108)]
    [return: MarshalAs(UnmanagedType.BStr)]
    public virtual extern string get_OrderLineKey();

    [MethodImpl(MethodImplOptions.InternalCall)]
    [SpecialName]
    [DispId(1745027108)]
    public virtual extern void set_OrderLineKey([In][Out][MarshalAs(UnmanagedType.BStr)] ref string p0);

    [MethodImpl(MethodImplOptions.InternalCall)]
    [SpecialName]
    [DispId(1745027107)]
    [return: MarshalAs(UnmanagedType.BStr)]
    public virtual extern string get_POClassID();

    [MethodImpl(MethodImplOptions.InternalCall)]
    [SpecialName]
    [DispId(1745027107)]
    public virtual extern void set_POClassID([In][Out][MarshalAs(UnmanagedType.BStr)] ref string p0);

    [MethodImpl(MethodImplOptions.InternalCall)]
    [SpecialName]
    [DispId(1745027106)]
    public virtual extern double get_CurrencyRateUsed();

    [MethodImpl(MethodImplOptions.InternalCall)]
    [SpecialName]
    [DispId(1745027106)]
    public virtual extern void set_CurrencyRateUsed([In][Out] ref double p0);

    [MethodImpl(MethodImplOptions.InternalCall)]
    [SpecialName]
    [DispId(1745027105)]
    public virtual extern double get_HomeSuppliersCost();

    [MethodImpl(MethodImplOptions.InternalCall)]
    [SpecialName]
    [DispId(1745027105)]
    public virtual extern void set_HomeSuppliersCost([In][Out] ref double p0);

    [MethodImpl(MethodImplOptions.InternalCall)]
    [SpecialName]
    [DispId(1745027104)]
    [return: MarshalAs(UnmanagedType.BStr)]
    public virtual extern string get_JobConnectorID();

    [MethodImpl(MethodImplOptions.InternalCall)]
    [SpecialName]
    [DispId(1745027104)]
    public virtual extern void set_JobConnectorID([In][Out][MarshalAs(UnmanagedType.BStr)] ref string p0);

    [MethodImpl(MethodImplOptions.InternalCall)]
    [SpecialName]
    [DispId(1745027103)]
    [return: MarshalAs(UnmanagedType.BStr)]
    public virtual extern string get_JobCostID();

    [MethodImpl(MethodImplOptions.InternalCall)]
    [SpecialName]
    [DispId(1745027103)]
    public virtual extern void set_JobCostID([In][Out][MarshalAs(UnmanagedType.BStr)] ref string p0);

    /// <summary>
    /// TaxInc crosses as a 16-bit short rather than a bool. What its values mean is decided by the
    /// COM object, not by this declaration.
    /// </summary>
    [MethodImpl(MethodImplOptions.InternalCall)]
    [SpecialName]
    [DispId(1745027102)]
    public virtual extern short get_TaxInc();

    [MethodImpl(MethodImplOptions.InternalCall)]
    [SpecialName]
    [DispId(1745027102)]
    public virtual extern void set_TaxInc([In][Out] ref short p0);

    [MethodImpl(MethodImplOptions.InternalCall)]
    [SpecialName]
    [DispId(1745027101)]
    [return: MarshalAs(UnmanagedType.BStr)]
    public virtual extern string get_TaxID();

    [MethodImpl(MethodImplOptions.InternalCall)]
    [SpecialName]
    [DispId(1745027101)]
    public virtual extern void set_TaxID([In][Out][MarshalAs(UnmanagedType.BStr)] ref string p0);

    [MethodImpl(MethodImplOptions.InternalCall)]
    [SpecialName]
    [DispId(1745027100)]
    [return: MarshalAs(UnmanagedType.BStr)]
    public virtual extern string get_IN_TransferID();

    [MethodImpl(MethodImplOptions.InternalCall)]
    [SpecialName]
    [DispId(1745027100)]
    public virtual extern void set_IN_TransferID([In][Out][MarshalAs(UnmanagedType.BStr)] ref string p0);

    [MethodImpl(MethodImplOptions.InternalCall)]
    [SpecialName]
    [DispId(1745027099)]
    [return: MarshalAs(UnmanagedType.BStr)]
    public virtual extern string get_IN_CentralWarehouseID();

    [MethodImpl(MethodImplOptions.InternalCall)]
    [SpecialName]
    [DispId(1745027099)]
    public virtual extern void set_IN_CentralWarehouseID([In][Out][MarshalAs(UnmanagedType.BStr)] ref string p0);

    [MethodImpl(MethodImplOptions.InternalCall)]
    [SpecialName]
    [DispId(1745027098)]
    [return: MarshalAs(UnmanagedType.BStr)]
    public virtual extern string get_ClassDescription();

    [MethodImpl(MethodImplOptions.InternalCall)]
    [SpecialName]
    [DispId(1745027098)]
    public virtual extern void set_ClassDescription([In][Out][MarshalAs(UnmanagedType.BStr)] ref string p0);

    [MethodImpl(MethodImplOptions.InternalCall)]
    [SpecialName]
    [DispId(1745027097)]
    [return: MarshalAs(UnmanagedType.BStr)]
    public virtual extern string get_ClassificationID();

    [MethodImpl(MethodImplOptions.InternalCall)]
    [SpecialName]
    [DispId(1745027097)]
    public virtual extern void set_ClassificationID([In][Out][MarshalAs(UnmanagedType.BStr)] ref string p0);

    /// <summary>
    /// DeliveryDays, OrderLineNo and DecimalPlaces are also shorts, so values outside -32768 to
    /// 32767 cannot be passed through these accessors.
    /// </summary>
    [MethodImpl(MethodImplOptions.InternalCall)]
    [SpecialName]
    [DispId(1745027096)]
    public virtual extern short get_DeliveryDays();

    [MethodImpl(MethodImplOptions.InternalCall)]
    [SpecialName]
    [DispId(1745027096)]
    public virtual extern void set_DeliveryDays([In][Out] ref short p0);

    [MethodImpl(MethodImplOptions.InternalCall)]
    [SpecialName]
    [DispId(1745027095)]
    public virtual extern double get_OrderUnits();

    [MethodImpl(MethodImplOptions.InternalCall)]
    [SpecialName]
    [DispId(1745027095)]
    public virtual extern void set_OrderUnits([In][Out] ref double p0);

    [MethodImpl(MethodImplOptions.InternalCall)]
    [SpecialName]
    [DispId(1745027094)]
    [return: MarshalAs(UnmanagedType.BStr)]
    public virtual extern string get_HistoryText_Comment();

    [MethodImpl(MethodImplOptions.InternalCall)]
    [SpecialName]
    [DispId(1745027094)]
    public virtual extern void set_HistoryText_Comment([In][Out][MarshalAs(UnmanagedType.BStr)] ref string p0);

    /// <summary>
    /// LastSavedDateTime is typed DateTime, which default interop marshals as a COM DATE value.
    /// Compare DeliveryDate below, which is not typed DateTime.
    /// </summary>
    [MethodImpl(MethodImplOptions.InternalCall)]
    [SpecialName]
    [DispId(1745027093)]
    public virtual extern DateTime get_LastSavedDateTime();

    [MethodImpl(MethodImplOptions.InternalCall)]
    [SpecialName]
    [DispId(1745027093)]
    public virtual extern void set_LastSavedDateTime([In][Out] ref DateTime p0);

    [MethodImpl(MethodImplOptions.InternalCall)]
    [SpecialName]
    [DispId(1745027092)]
    public virtual extern short get_OrderLineNo();

    [MethodImpl(MethodImplOptions.InternalCall)]
    [SpecialName]
    [DispId(1745027092)]
    public virtual extern void set_OrderLineNo([In][Out] ref short p0);

    [MethodImpl(MethodImplOptions.InternalCall)]
    [SpecialName]
    [DispId(1745027091)]
    public virtual extern short get_DecimalPlaces();

    [MethodImpl(MethodImplOptions.InternalCall)]
    [SpecialName]
    [DispId(1745027091)]
    public virtual extern void set_DecimalPlaces([In][Out] ref short p0);

    [MethodImpl(MethodImplOptions.InternalCall)]
    [SpecialName]
    [DispId(1745027090)]
    public virtual extern double get_Delivered();

    [MethodImpl(MethodImplOptions.InternalCall)]
    [SpecialName]
    [DispId(1745027090)]
    public virtual extern void set_Delivered([In][Out] ref double p0);

    /// <summary>
    /// DeliveryDate is marshalled as a VARIANT (UnmanagedType.Struct), so the getter returns
    /// object. A VARIANT may hold a date, another type or nothing, and an empty one arrives as
    /// null. Check the runtime type before casting to DateTime.
    /// </summary>
    [MethodImpl(MethodImplOptions.InternalCall)]
    [SpecialName]
    [DispId(1745027089)]
    [return: MarshalAs(UnmanagedType.Struct)]
    public virtual extern object get_DeliveryDate();

    /// <summary>
    /// The object argument is sent as a VARIANT by ref, so the COM side may hand back a different
    /// value or type in the caller's variable.
    /// </summary>
    [MethodImpl(MethodImplOptions.InternalCall)]
    [SpecialName]
    [DispId(1745027089)]
    public virtual extern void set_DeliveryDate([In][Out][MarshalAs(UnmanagedType.Struct)] ref object p0);

    [MethodImpl(MethodImplOptions.InternalCall)]
    [SpecialName]
    [DispId(1745027088)]
    public virtual extern double get_FxAmount();

    [MethodImpl(MethodImplOptions.InternalCall)]
    [SpecialName]
    [DispId(1745027088)]
    public virtual extern void set_FxAmount([In][Out] ref double p0);

    [MethodImpl(MethodImplOptions.InternalCall)]
    [SpecialName]
    [DispId(1745027087)]
    public virtual extern double get_HomeLandedCost();

    [MethodImpl(MethodImplOptions.InternalCall)]
    [SpecialName]
    [DispId(1745027087)]
    public virtual extern void set_HomeLandedCost([In][Out] ref double p0);

    [MethodImpl(MethodImplOptions.InternalCall)]
    [SpecialName]
    [DispId(1745027086)]
    public virtual extern double get_Allocated();

    [MethodImpl(MethodImplOptions.InternalCall)]
    [SpecialName]
    [DispId(1745027086)]
    public virtual extern void set_Allocated([In][Out] ref double p0);
}

/// <summary>
/// Collection proxy for order lines. ComSourceInterfaces names the event source interface in its
/// null-separated, double-null-terminated list form. That lets the runtime connect managed handlers
/// to the COM object's events, and implementing IEnumerable makes the collection usable with
/// foreach.
/// </summary>
[ComImport]
[Guid("5D2A7273-F804-4D1B-B986-B41A06BDB48A")]
[TypeLibType(TypeLibTypeFlags.FCanCreate)]
[ClassInterface(ClassInterfaceType.None)]
[ComSourceInterfaces("BralaZo.__clsPorderLines\0\0")]
public class clsPorderLinesClass : _clsPorderLines, clsPorderLines, __clsPorderLines_Event, IEnumerable
{
    /// <summary>
    /// DispId -4 is the standard COM new-enumerator id. The custom marshaler wraps the IEnumVARIANT
    /// returned by the COM object as an IEnumerator, so foreach yields each item as object, which
    /// must be cast to a line type. FHidden keeps the member out of type-library browsers.
    /// </summary>
    [MethodImpl(MethodImplOptions.InternalCall)]
    [DispId(-4)]
    [TypeLibFunc(TypeLibFuncFlags.FHidden)]
    [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType = "System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
    public virtual extern IEnumerator GetEnumerator();

    /// <summary>
    /// The recalculation runs on the COM side and reports its outcome as a LinesReturnCodes value,
    /// which callers should check. A failing HRESULT from the call itself still surfaces as a
    /// COMException.
    /// </summary>
    [MethodImpl(MethodImplOptions.InternalCall)]
    [DispId(1610809351)]
    public virtual extern LinesReturnCodes CalculateTotalCubic();

    /// <summary>
    /// Weight recalculation follows the same pattern as CalculateTotalCubic and is independent of
    /// it, so calling one does not refresh the other's result.
    /// </summary>
    [MethodImpl(MethodImplOptions.InternalCall)]
    [DispId(1610809352)]
    public virtual extern LinesReturnCodes CalculateTotalWeight();

    /// <summary>
    /// Key is passed as an In-only BSTR by value, unlike the property setters, so the caller's
    /// string is never written back. The result uses default COM bool marshalling (VARIANT_BOOL).
    /// </summary>
    [MethodImpl(MethodImplOptions.InternalCall)]
    [DispId(1610809355)]
    public virtual extern bool Exists([In][MarshalAs(UnmanagedType.BStr)] string Key);
    /// <summary>
    /// add_LineChanged and remove_LineChanged back the LineChanged event of __clsPorderLines_Event,
    /// connecting the handler to the COM object through the event source interface named above.
    /// </summary>
    [MethodImpl(MethodImplOptions.InternalCall)]
    public virtual extern void add_LineChanged(__clsPorderLines_LineChangedEventHandler handler);
    /// <summary>
    /// Remove each handler that was added. A handler left attached keeps its event sink connected
    /// to the COM object, which keeps the delegate and its target reachable.
    /// </summary>
    [MethodImpl(MethodImplOptions.InternalCall)]
    public virtual extern void remove_LineChanged(__clsPorderLines_LineChangedEventHandler handler);
}
