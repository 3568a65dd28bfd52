/*
 * Wraps a creatable COM collection of logical printers so managed code can call it; every method
 * is an extern with no managed body, dispatched to the COM object by its DispId. Printers are
 * looked up by name or as the default, added or removed with a LogicalPrintersReturnCodes result,
 * and enumerated with foreach. Changes are reported through five events, Changed, BeforeAdded,
 * Added, BeforeRemoved and Removed, whose handlers are attached with the add_ and remove_ pairs on
 * the source interface.
 */
using System.Collections;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace ZalnoVik
{
    /// <summary>
    /// The source-interface string is a null-separated list ending in a double null, so the runtime
    /// hooks up only __clsLogicalPrinters as the event connection point.
    /// </summary>
    [ComImport]
    [Guid("70A68515-5893-4FED-AC45-A3D237DA328F")]
    [ComSourceInterfaces("ZalnoVik.__clsLogicalPrinters\0\0")]
    [TypeLibType(TypeLibTypeFlags.FCanCreate)]
    [ClassInterface(ClassInterfaceType.None)]
    public class clsLogicalPrintersClass : _clsLogicalPrinters, clsLogicalPrinters, __clsLogicalPrinters_Event, IEnumerable
    { 
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1610809349)]
        public virtual extern void CleanUp();
        /// <summary>
        /// FieldName is passed by reference as a BStr, so the COM side can replace the caller's
        /// string, while Key is input only.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1610809350)]
        public virtual extern void RaiseChangedEvent([In, MarshalAs(UnmanagedType.BStr)] string Key, [In, Out, MarshalAs(UnmanagedType.BStr)] ref string FieldName);
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1610809352)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern clsLogicalPrinter GetLogicalPrinterFromName([In, MarshalAs(UnmanagedType.BStr)] string LogicalPrinterName);
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1610809353)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern clsLogicalPrinter GetDefaultLogicalPrinter();
        /// <summary>
        /// DispId -4 marks the standard COM enumerator member, and the custom marshaler turns the
        /// returned IEnumVARIANT into a managed IEnumerator for foreach.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(-4)]
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType = "System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        public virtual extern IEnumerator GetEnumerator();
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1610809355)]
        public virtual extern void Setup();
        
        /// <summary>
        /// NewKey is optional and passed in and out by reference, so the COM side can hand back a
        /// string through it alongside the LogicalPrintersReturnCodes result.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1610809356)]
        public virtual extern LogicalPrintersReturnCodes AddLogicalPrinter([In, MarshalAs(UnmanagedType.BStr)] string LogicalPrinterName, [In, MarshalAs(UnmanagedType.BStr)] string DeviceName, [In, MarshalAs(UnmanagedType.BStr)] string DriverName, [In, MarshalAs(UnmanagedType.BStr)] string Port, [In] bool Default, [In, Out, Optional, MarshalAs(UnmanagedType.BStr)] ref string NewKey);
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1610809357)]
        public virtual extern void ClearError();
        
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1610809361)]
        public virtual extern LogicalPrintersReturnCodes RemoveLogicalPrinter([In, MarshalAs(UnmanagedType.BStr)] string Key);
        /// <summary>
        /// Each add_/remove_ pair is the accessor behind a COM event, and the runtime uses them to
        /// subscribe or unsubscribe a delegate through the connection point.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void add_Changed(__clsLogicalPrinters_ChangedEventHandler handler);
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void remove_Changed(__clsLogicalPrinters_ChangedEventHandler handler);
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void add_BeforeRemoved(__clsLogicalPrinters_BeforeRemovedEventHandler handler);
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void remove_BeforeRemoved(__clsLogicalPrinters_BeforeRemovedEventHandler handler);
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void add_Removed(__clsLogicalPrinters_RemovedEventHandler handler);
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void remove_Removed(__clsLogicalPrinters_RemovedEventHandler handler);
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void add_BeforeAdded(__clsLogicalPrinters_BeforeAddedEventHandler handler);
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void remove_BeforeAdded(__clsLogicalPrinters_BeforeAddedEventHandler handler);
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void add_Added(__clsLogicalPrinters_AddedEventHandler handler);
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void remove_Added(__clsLogicalPrinters_AddedEventHandler handler);
    }
}
