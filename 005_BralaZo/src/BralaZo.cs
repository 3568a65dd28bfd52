/*
 * Declares .NET views of a COM library: enums with fixed integer values, plus creatable COM
 * classes for reorder methods, sales order lines, shipping addresses and to-do lists. Every class
 * member is extern with InternalCall, so the runtime forwards each call to the underlying COM
 * object instead of running managed code. Properties appear as get_/set_ method pairs that share
 * one DispId, and the collection classes expose a DispId -4 enumerator so managed callers can use
 * foreach. Enum values cross the COM boundary as plain integers, so they must stay as declared.
 */
namespace BralaZo
{
    using System;
    using System.Runtime.InteropServices;
    using System.Runtime.CompilerServices;
    using System.Collections;

    //
    // TypeLib:  BralaZo
    // Version:  1.2
    //

    [Guid("00E1C48A-BF68-4FCE-8043-BF7E33E3A883")]
    public enum enumBralaZoReturnCodes
    {
        /// <summary>
        /// Success is -1 and failure is 0, matching True and False in COM automation. Cancellation
        /// is 1, so a nonzero test cannot tell success from a client cancel; compare against the
        /// named member.
        /// </summary>
        e_PurchaseOrderReturnCodeSuccess = -1,
        e_PurchaseOrderReturnCodeFailure = 0,
        e_PurchaseOrderReturnCodeClientCancelled = 1,
    }

    [Guid("D1F66909-ECF4-4D7D-BB27-1E6D6F74902F")]
    public enum eumBrarerixPurchseOrderLineTypes
    {
        /// <summary>
        /// Line types start at 1, so a zero value, including
        /// default(eumBrarerixPurchseOrderLineTypes), matches no member.
        /// </summary>
        eumLineTypeStock = 1,
        eumLineTypeCustom = 2,
        eumLineTypeComment = 3,
    }

    [Guid("B05AA235-383A-46A4-957A-2A02F11D5C26")]
    public enum eumBrarerixPurchseOrderMonth
    {
        /// <summary>
        /// Months are zero-based. Converting from DateTime.Month means subtracting one: March is
        /// Month 3 and maps to eumMar, value 2, while passing 3 unchanged would select eumApr.
        /// </summary>
        eumJan = 0,
        eumFeb = 1,
        eumMar = 2,
        eumApr = 3,
        eumMay = 4,
        eumJun = 5,
        eumJuly = 6,
        eumAug = 7,
        eumSep = 8,
        eumOct = 9,
        eumNov = 10,
        eumDec = 11,
    }

    [Guid("BFA29884-FEEE-479C-AD48-0A2C51A586DC")]
    public enum eumBrarerixPurchseOrderReadModes
    {
        /// <summary>
        /// Because eumActualRecord is 0, it is the value an uninitialized field or default() of
        /// this enum holds.
        /// </summary>
        eumActualRecord = 0,
        eumPriorRecord = 1,
        eumNextRecord = 2,
        eumFirstRecord = 3,
        eumLastRecord = 4,
    }

    [Guid("6DE831E5-B99D-4B71-9CFD-31A131C58AE9")]
    public enum eumBrarerixPurchseOrderStatus
    {
        /// <summary>
        /// eumNew is -1 and eumNotSent is 0, so default() of this enum yields eumNotSent, not
        /// eumNew; a new variable must be set to eumNew explicitly.
        /// </summary>
        eumNew = -1,
        eumNotSent = 0,
        eumAwaitingOrderApproval = 1,
        eumAwaitingEDIProcessing = 2,
        eumSent = 3,
        eumReceiptAcknowledged = 4,
        eumAccepted = 5,
        eumAcceptedWithUpdates = 6,
        eumRejected = 7,
        eumAwaitingInvoiceApproval = 8,
        eumInvoicing = 9,
        eumClosed = 10,
    }

    [Guid("2DAFCA3F-50D7-4E90-B29C-25B0D46B88E8")]
    public enum eumBrarerixPurchseOrderTaxOverRide
    {
        /// <summary>
        /// eumDefaultTax is 0 and so is the default value of this enum.
        /// </summary>
        eumDefaultTax = 0,
        eumNewTax = 1,
        eumAllNewTax = 2,
    }

    [Guid("DBC2B387-8447-442A-B6A1-AC1731807FFE")]
    public enum eumBrarerixPurchseOrderType
    {
        eumDefault = 0,
        eumBackToBack = 1,
        eumMultiBack = 2,
    }

    [Guid("C0FC8818-0848-4B3E-BF05-9A7516D9C740")]
    public enum eumBrarerixPurchseSupplierType
    {
        eumCreditor = 0,
        eumWarehouse = 1,
    }

    /// <summary>
    /// FCanCreate marks the class as creatable, so new clsReOrderMethodClass() activates the COM
    /// object registered under this Guid. ClassInterfaceType.None means no extra class interface is
    /// exposed; calls go through the implemented interfaces.
    /// </summary>
    [ComImport, Guid("B877A72E-14B1-4FA9-91DD-D6E11F7699CC"), 
     TypeLibType(TypeLibTypeFlags.FCanCreate), ClassInterface(ClassInterfaceType.None)]
    public class clsReOrderMethodClass : _clsReOrderMethod, clsReOrderMethod
    {
        /// <summary>
        /// The getter and setter share DispId 0x68030002, which is how late-bound COM callers see
        /// them as one property; the other pairs below follow the same scheme.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(0x68030002)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string get_SPName();
        /// <summary>
        /// The value is passed by ref with In and Out and marshaled as a BSTR, so the COM object
        /// may write a new string back into the caller's variable; the argument must be an
        /// assignable local or field.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(0x68030002)]
        public virtual extern void set_SPName([In, Out, MarshalAs(UnmanagedType.BStr)] ref string p0);
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(0x68030001)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string get_SPDescription();
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(0x68030001)]
        public virtual extern void set_SPDescription([In, Out, MarshalAs(UnmanagedType.BStr)] ref string p0);
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(0x68030000)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string get_LineKey();
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(0x68030000)]
        public virtual extern void set_LineKey([In, Out, MarshalAs(UnmanagedType.BStr)] ref string p0);
    }

    [ComImport, Guid("BFCDBDF2-B6CF-4A9D-BBA7-88F979682AD1"), TypeLibType(TypeLibTypeFlags.FCanCreate), 
     ClassInterface(ClassInterfaceType.None)]
    public class clsReOrderMethodsClass : _clsReOrderMethods, clsReOrderMethods, IEnumerable
    {
        /// <summary>
        /// DispId -4 is the standard COM enumerator id. The custom marshaler wraps the object's
        /// IEnumVARIANT as an IEnumerator so foreach works, and FHidden keeps the method out of
        /// object browsers.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), 
         TypeLibFunc(TypeLibFuncFlags.FHidden), DispId(-4)]
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        public virtual extern IEnumerator GetEnumerator();
    }

    [ComImport, Guid("222EA485-DA47-45DF-ACDF-81AB92658784"), TypeLibType(TypeLibTypeFlags.FCanCreate), 
     ClassInterface(ClassInterfaceType.None)]
    public class clsSalesOrderLineClass : _clsSalesOrderLine, clsSalesOrderLine
    {
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(0x68030004)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string get_PartNo();
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(0x68030004)]
        public virtual extern void set_PartNo([In, Out, MarshalAs(UnmanagedType.BStr)] ref string p0);
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(0x68030003)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string get_PartID();
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(0x68030003)]
        public virtual extern void set_PartID([In, Out, MarshalAs(UnmanagedType.BStr)] ref string p0);
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(0x68030002)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string get_InvoiceLineID();
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(0x68030002)]
        public virtual extern void set_InvoiceLineID([In, Out, MarshalAs(UnmanagedType.BStr)] ref string p0);
        /// <summary>
        /// Qty is a double, so fractional quantities such as 2.5 pass through without rounding.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(0x68030001)]
        public virtual extern double get_Qty();
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(0x68030001)]
        public virtual extern void set_Qty([In, Out] ref double p0);
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(0x68030000)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string get_BackOrderID();
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(0x68030000)]
        public virtual extern void set_BackOrderID([In, Out, MarshalAs(UnmanagedType.BStr)] ref string p0);
    }

    [ComImport, TypeLibType(TypeLibTypeFlags.FCanCreate), Guid("1A093356-EC80-4DC9-8D0F-DE034E7AE454"), 
     ClassInterface(ClassInterfaceType.None)]
    public class clsSalesOrderLinesClass : _clsSalesOrderLines, clsSalesOrderLines, 
        IEnumerable
    {
        /// <summary>
        /// Because oNewLine is In/Out by ref, the COM method may replace the caller's reference as
        /// well as return a line; use the returned interface afterward.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030001)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern clsSalesOrderLine Add([In, Out, MarshalAs(UnmanagedType.Interface)] 
                                                    ref clsSalesOrderLine oNewLine);
        /// <summary>
        /// Remove takes a VARIANT, so any boxed value can be passed as vntIndexKey; which entry it
        /// matches is decided by the COM object.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030002)]
        public virtual extern void Remove([In, Out, MarshalAs(UnmanagedType.Struct)] 
                                          ref object vntIndexKey);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(-4), 
         TypeLibFunc(TypeLibFuncFlags.FHidden)]
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        public virtual extern IEnumerator GetEnumerator();
    }

    [ComImport, Guid("01691FA0-8A93-4E14-8BE6-F6E9D0B4C396"), 
     ClassInterface(ClassInterfaceType.None), TypeLibType(TypeLibTypeFlags.FCanCreate)]
    public class clsShippingAddressClass : _clsShippingAddress, clsShippingAddress
    {
        /// <summary>
        /// CleanUp is the only method this class declares directly.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030010)]
        public virtual extern void CleanUp();
    }

    [ComImport, Guid("74F86B7B-C687-4B71-BA64-6960CA43294A"), 
     TypeLibType(TypeLibTypeFlags.FCanCreate), ComSourceInterfaces("BralaZo.__clsTodos\0\0"), 
     ClassInterface(ClassInterfaceType.None)]
    public class clsTodosClass : _clsTodos, clsTodos, __clsTodos_Event, IEnumerable
    {
        [MethodImpl(MethodImplOptions.InternalCall), 
         DispId(-4)]
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        public virtual extern IEnumerator GetEnumerator();
        /// <summary>
        /// add_TodoChanged and remove_TodoChanged are the event accessors; removing with the same
        /// delegate instance that was added detaches it.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void add_TodoChanged(__clsTodos_TodoChangedEventHandler handler);
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void remove_TodoChanged(__clsTodos_TodoChangedEventHandler handler);
    }
}
