/*
 * Declares a runtime-callable wrapper for a COM class, so managed code can create the object and
 * call into it. Every member is extern with InternalCall and Runtime code type, so the CLR
 * forwards each call to the COM object instead of running managed code. Property accessors come in
 * get/set pairs that share one DispId, while plain methods each have their own. The add/remove
 * pair connects managed handlers to the object's outgoing event interface. No fields are declared,
 * so every value lives in the COM object.
 */
namespace DorlaZa
{
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using VBA;

    /// <summary>
    /// The Guid is the class id that a managed new is resolved against. FCanCreate marks the class
    /// as creatable. ClassInterfaceType.None means no extra class interface is generated, so
    /// members are reached only through the implemented interfaces. ComSourceInterfaces names
    /// __StdFunctions as the event source, and the double null ends that list string.
    /// </summary>
    [ComImport, Guid("B2858CFE-C071-4D63-8CB7-EB058E8D5303"), TypeLibType(TypeLibTypeFlags.FCanCreate), ComSourceInterfaces("DorlaZa.__StdFunctions\0\0"), ClassInterface(ClassInterfaceType.None)]
    public class StdFunctionsClass : _StdFunctions, StdFunctions, __StdFunctions_Event
    {
        /// <summary>
        /// This getter and setter share DispId 0x68030012, which makes them the read and write
        /// halves of one dispatch property. The same pairing holds for every get_/set_ couple in
        /// this class, so a changed id must be changed on both halves.
        /// </summary>
        [DispId(0x68030012), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern bool get_DescribeCol();
        /// <summary>
        /// The new value is passed by reference as [In, Out], so the COM side receives the caller's
        /// variable and may write back into it. C# therefore requires callers to pass a variable,
        /// not a literal.
        /// </summary>
        [DispId(0x68030012), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern void set_DescribeCol([In, Out] ref bool p0);
        [DispId(0x68030011), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern bool get_GetDataAtLoad();
        [DispId(0x68030011), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern void set_GetDataAtLoad([In, Out] ref bool p0);
        /// <summary>
        /// Result takes a 16-bit index and returns a ResultSet as a COM interface pointer, which
        /// the runtime wraps for managed use. Which index values are accepted is decided by the COM
        /// object.
        /// </summary>
        [return: MarshalAs(UnmanagedType.Interface)]
        [DispId(0x6003001B), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern ResultSet Result([In] short Index);
        [DispId(0x6803000E), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern QuickFilterButtons get_QuickFilterButton();
        [DispId(0x6803000E), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern void set_QuickFilterButton([In, Out] ref QuickFilterButtons p0);
        [DispId(0x6803000D), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern SortOrderButtons get_SortOrderButton();
        [DispId(0x6803000D), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern void set_SortOrderButton([In, Out] ref SortOrderButtons p0);
        [DispId(0x6803000B), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern bool get_UsePinBoard();
        [DispId(0x6803000B), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern void set_UsePinBoard([In, Out] ref bool p0);
        /// <summary>
        /// Strings cross the boundary as BSTRs. The getter's returned BSTR becomes a managed
        /// string, and the setter's ref string is marshaled in both directions.
        /// </summary>
        [return: MarshalAs(UnmanagedType.BStr)]
        [DispId(0x6803000A), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern string get_ConnectionDetails();
        [DispId(0x6803000A), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern void set_ConnectionDetails([MarshalAs(UnmanagedType.BStr), In, Out] ref string p0);
        [DispId(0x68030009), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern short get_FilterNo();
        [DispId(0x68030009), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern void set_FilterNo([In, Out] ref short p0);
        [DispId(0x68030008), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern short get_ActiveFilterNo();
        [DispId(0x68030008), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern void set_ActiveFilterNo([In, Out] ref short p0);
        [DispId(0x68030006), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern short get_CurrentOption();
        [DispId(0x68030006), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern void set_CurrentOption([In, Out] ref short p0);
        [return: MarshalAs(UnmanagedType.BStr)]
        [DispId(0x68030005), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern string get_PreTypedKeys();
        [DispId(0x68030005), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern void set_PreTypedKeys([MarshalAs(UnmanagedType.BStr), In, Out] ref string p0);
        [return: MarshalAs(UnmanagedType.BStr)]
        [DispId(0x68030004), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern string get_Caption();
        [DispId(0x68030004), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern void set_Caption([MarshalAs(UnmanagedType.BStr), In, Out] ref string p0);
        /// <summary>
        /// DataType, ReturnOrder and ColFormat are read-only indexed properties. Each takes a
        /// 16-bit column number by reference and has no setter declared here.
        /// </summary>
        [DispId(0x68030002), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern short get_DataType([In, Out] ref short ColumnNumber);
        [DispId(0x68030001), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern short get_ReturnOrder([In, Out] ref short ColumnNumber);
        [return: MarshalAs(UnmanagedType.BStr)]
        [DispId(0x68030000), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern string get_ColFormat([In, Out] ref short ColumnNumber);
        /// <summary>
        /// AddSearchOption takes a typed SearchOption interface. AddSearchOptionEX takes its
        /// argument as a VARIANT instead, so the managed signature does not check the argument's
        /// type.
        /// </summary>
        [DispId(0x6003001C), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern void AddSearchOption([MarshalAs(UnmanagedType.Interface), In, Out] ref SearchOption NewSearchOption);
        [DispId(0x6003001D), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern void AddSearchOptionEX([MarshalAs(UnmanagedType.Struct), In, Out] ref object NewSearchOption);
        [DispId(0x6003001E), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern void Clear();
        /// <summary>
        /// SetDefaultSearch and SetDefaultSearch2 have identical signatures and differ only in
        /// DispId. Each returns a bool from the COM object.
        /// </summary>
        [DispId(0x6003001F), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern bool SetDefaultSearch([In, Out] ref SearchModes SearchMode);
        [DispId(0x60030020), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern bool SetDefaultSearch2([In, Out] ref SearchModes SearchMode);
        [DispId(0x60030021), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern bool Show();
        [DispId(0x60030022), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern void CallBreakout();
        [DispId(0x60030025), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern void ForceUnload();
        [DispId(0x60030026), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern void SortSearchOptions([In, Out] ref SearchOptionSortOrders SortOrder);
        /// <summary>
        /// The collection is a VBA Collection interface, strPropertyName travels as a VARIANT, and
        /// blnCompareNumeric is optional with a default of false. All three are by reference, so
        /// the COM side may write to the caller's variables as well as return a Collection.
        /// </summary>
        [return: MarshalAs(UnmanagedType.Interface)]
        [DispId(0x60030027), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern Collection SortItemCollection([MarshalAs(UnmanagedType.Interface), In, Out] ref Collection Col, [MarshalAs(UnmanagedType.Struct), In, Out] ref object strPropertyName, [Optional, DefaultParameterValue(false), In, Out] ref bool blnCompareNumeric);
        [DispId(0x6803001A), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern void set_SQLWhereCondition([MarshalAs(UnmanagedType.BStr), In, Out] ref string p0);
        [return: MarshalAs(UnmanagedType.BStr)]
        [DispId(0x6803001A), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern string get_SQLWhereCondition();
        [DispId(0x68030019), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern void set_ParentHwnd([In, Out] ref int p0);
        [DispId(0x68030019), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern int get_ParentHwnd();
        [DispId(0x68030018), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern void set_ParentFormHwnd([In, Out] ref int p0);
        [DispId(0x68030018), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern int get_ParentFormHwnd();
        /// <summary>
        /// MaxDisplayRows is a 16-bit short, so it ranges from -32768 to 32767.
        /// </summary>
        [DispId(0x68030016), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern void set_MaxDisplayRows([In, Out] ref short p0);
        [DispId(0x68030016), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern short get_MaxDisplayRows();
        /// <summary>
        /// StartUpPosition is typed by the StartUpPositions enum, while StartUpLeft and StartUpTop
        /// below are 32-bit ints.
        /// </summary>
        [DispId(0x68030015), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern void set_StartUpPosition([In, Out] ref StartUpPositions p0);
        [DispId(0x68030015), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern StartUpPositions get_StartUpPosition();
        [DispId(0x68030014), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern void set_StartUpLeft([In, Out] ref int p0);
        [DispId(0x68030014), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern int get_StartUpLeft();
        [DispId(0x68030013), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern void set_StartUpTop([In, Out] ref int p0);
        [DispId(0x68030013), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern int get_StartUpTop();
        /// <summary>
        /// These are the event accessors for CurrentActivity. Through the ComSourceInterfaces
        /// attribute, the runtime subscribes the handler to the object's event interface on add and
        /// detaches it on remove.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern void add_CurrentActivity(__StdFunctions_CurrentActivityEventHandler handler);
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern void remove_CurrentActivity(__StdFunctions_CurrentActivityEventHandler handler);
    }
}
