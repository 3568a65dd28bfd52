/*
 * Declares, for COM interop, the interface of an external COM object, so managed code can read and
 * change its settings and call its actions. Each setting is a get_/set_ method pair sharing one
 * DispId, column metadata comes from getters indexed by a by-ref column number, and actions are
 * plain methods with DispIds in the 0x6003 range. The runtime supplies every body, marshaling
 * strings as BSTR, object parameters as VARIANT and interface parameters as COM interface
 * pointers. No InterfaceType attribute is given, so the interface is treated as dual and calls go
 * through vtable slots in declaration order. Members must keep this order and these exact
 * signatures, or a call reaches the wrong native method.
 */
#pragma warning disable 1591

namespace DorlaZa
{
    using global::System;
    using global::System.Runtime.InteropServices;
    using global::System.Runtime.InteropServices.ComTypes;


    /// <summary>
    /// The Guid is the interface ID the runtime uses in QueryInterface when a COM object is cast to
    /// this type, so it must match the component's type library exactly. ComConversionLoss records
    /// that some type information could not be expressed in these signatures. TypeLibType 4304
    /// combines the Hidden, Dual, NonExtensible and Dispatchable flags.
    /// </summary>
    [global::System.Runtime.InteropServices.GuidAttribute("5B8DBAA8-64E2-4B4D-9F79-3B75A3B76751")]

    [global::System.Runtime.InteropServices.ComConversionLossAttribute()]
    [global::System.Runtime.InteropServices.TypeLibTypeAttribute(4304)]
    [global::System.Runtime.InteropServices.ComImport()]

    public interface _StdFunctions
    {
        
        /// <summary>
        /// InternalCall with no body means the runtime's COM stub performs the call. The set_
        /// prefix and SpecialName make this an accessor to late-bound callers, but C# sees a plain
        /// method, so callers write set_SQLWhereCondition(ref s). The string goes out as a BSTR,
        /// and because the parameter is In/Out by ref, any value the object writes back replaces
        /// the caller's variable.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.InteropServices.DispIdAttribute(0x6803001A)]
        [global::System.Runtime.CompilerServices.SpecialNameAttribute()]
        void set_SQLWhereCondition([global::System.Runtime.InteropServices.InAttribute()] [global::System.Runtime.InteropServices.OutAttribute()] [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] ref string p0);
        
        /// <summary>
        /// This getter shares DispId 0x6803001A with its setter, so dispatch clients see one
        /// property. The marshaler turns the returned BSTR into a managed string and frees the
        /// native copy; a null BSTR arrives as null.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [return: global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)]
        [global::System.Runtime.InteropServices.DispIdAttribute(0x6803001A)]
        [global::System.Runtime.CompilerServices.SpecialNameAttribute()]
        string get_SQLWhereCondition();
        
        /// <summary>
        /// The value is a 32-bit int passed by reference in both directions. Here the setter comes
        /// before the getter, while later pairs such as QuickFilterButton list the getter first;
        /// each position is a vtable slot, so the pairs must not be reordered to look alike.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.InteropServices.DispIdAttribute(0x68030019)]
        [global::System.Runtime.CompilerServices.SpecialNameAttribute()]
        void set_ParentHwnd([global::System.Runtime.InteropServices.InAttribute()] [global::System.Runtime.InteropServices.OutAttribute()] ref int p0);
        
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.InteropServices.DispIdAttribute(0x68030019)]
        [global::System.Runtime.CompilerServices.SpecialNameAttribute()]
        int get_ParentHwnd();
        
        /// <summary>
        /// This setting has DispId 0x68030018, distinct from ParentHwnd's 0x68030019, so the two
        /// values are stored and read separately.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.InteropServices.DispIdAttribute(0x68030018)]
        [global::System.Runtime.CompilerServices.SpecialNameAttribute()]
        void set_ParentFormHwnd([global::System.Runtime.InteropServices.InAttribute()] [global::System.Runtime.InteropServices.OutAttribute()] ref int p0);
        
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.InteropServices.DispIdAttribute(0x68030018)]
        [global::System.Runtime.CompilerServices.SpecialNameAttribute()]
        int get_ParentFormHwnd();
        
        /// <summary>
        /// short is a signed 16-bit value, so only -32768 to 32767 can be passed. An int must be
        /// cast first: (short)500 stays 500, while (short)40000 wraps to -25536 in unchecked code
        /// and throws OverflowException in checked code.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.InteropServices.DispIdAttribute(0x68030016)]
        [global::System.Runtime.CompilerServices.SpecialNameAttribute()]
        void set_MaxDisplayRows([global::System.Runtime.InteropServices.InAttribute()] [global::System.Runtime.InteropServices.OutAttribute()] ref short p0);
        
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.InteropServices.DispIdAttribute(0x68030016)]
        [global::System.Runtime.CompilerServices.SpecialNameAttribute()]
        short get_MaxDisplayRows();
        
        /// <summary>
        /// An enum crosses the boundary as its underlying integer, so any value of that integer
        /// type is passed through, including one with no named member.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.InteropServices.DispIdAttribute(0x68030015)]
        [global::System.Runtime.CompilerServices.SpecialNameAttribute()]
        void set_StartUpPosition([global::System.Runtime.InteropServices.InAttribute()] [global::System.Runtime.InteropServices.OutAttribute()] ref StartUpPositions p0);
        
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.InteropServices.DispIdAttribute(0x68030015)]
        [global::System.Runtime.CompilerServices.SpecialNameAttribute()]
        StartUpPositions get_StartUpPosition();
        
        /// <summary>
        /// Left and top positions are separate int settings with their own DispIds, so each needs
        /// its own call.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.InteropServices.DispIdAttribute(0x68030014)]
        [global::System.Runtime.CompilerServices.SpecialNameAttribute()]
        void set_StartUpLeft([global::System.Runtime.InteropServices.InAttribute()] [global::System.Runtime.InteropServices.OutAttribute()] ref int p0);
        
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.InteropServices.DispIdAttribute(0x68030014)]
        [global::System.Runtime.CompilerServices.SpecialNameAttribute()]
        int get_StartUpLeft();
        
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.InteropServices.DispIdAttribute(0x68030013)]
        [global::System.Runtime.CompilerServices.SpecialNameAttribute()]
        void set_StartUpTop([global::System.Runtime.InteropServices.InAttribute()] [global::System.Runtime.InteropServices.OutAttribute()] ref int p0);
        
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.InteropServices.DispIdAttribute(0x68030013)]
        [global::System.Runtime.CompilerServices.SpecialNameAttribute()]
        int get_StartUpTop();
        
        /// <summary>
        /// For COM interop a bool marshals by default as VARIANT_BOOL, where true is -1 and false
        /// is 0; the marshaler converts both ways, including the value copied back through ref.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.InteropServices.DispIdAttribute(0x68030012)]
        [global::System.Runtime.CompilerServices.SpecialNameAttribute()]
        void set_DescribeCol([global::System.Runtime.InteropServices.InAttribute()] [global::System.Runtime.InteropServices.OutAttribute()] ref bool p0);
        
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.InteropServices.DispIdAttribute(0x68030012)]
        [global::System.Runtime.CompilerServices.SpecialNameAttribute()]
        bool get_DescribeCol();
        
        /// <summary>
        /// Same VARIANT_BOOL marshaling as DescribeCol, under its own DispId 0x68030011.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.InteropServices.DispIdAttribute(0x68030011)]
        [global::System.Runtime.CompilerServices.SpecialNameAttribute()]
        void set_GetDataAtLoad([global::System.Runtime.InteropServices.InAttribute()] [global::System.Runtime.InteropServices.OutAttribute()] ref bool p0);
        
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.InteropServices.DispIdAttribute(0x68030011)]
        [global::System.Runtime.CompilerServices.SpecialNameAttribute()]
        bool get_GetDataAtLoad();
        
        /// <summary>
        /// Index is passed by value and marked In only, so unlike the setters nothing comes back
        /// through it. The returned interface pointer is wrapped in a runtime callable wrapper
        /// typed as ResultSet. Its DispId is in the 0x6003 range these declarations give to methods
        /// rather than accessors.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [return: global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.Interface)]
        [global::System.Runtime.InteropServices.DispIdAttribute(0x6003001B)]
        ResultSet Result([global::System.Runtime.InteropServices.InAttribute()] short Index);
        
        /// <summary>
        /// This pair lists the getter before the setter, and that slot order has to stay as
        /// declared.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.InteropServices.DispIdAttribute(0x6803000E)]
        [global::System.Runtime.CompilerServices.SpecialNameAttribute()]
        QuickFilterButtons get_QuickFilterButton();
        
        /// <summary>
        /// The enum value goes out and any value the object writes back is copied into the caller's
        /// variable.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.InteropServices.DispIdAttribute(0x6803000E)]
        [global::System.Runtime.CompilerServices.SpecialNameAttribute()]
        void set_QuickFilterButton([global::System.Runtime.InteropServices.InAttribute()] [global::System.Runtime.InteropServices.OutAttribute()] ref QuickFilterButtons p0);
        
        /// <summary>
        /// Getter-first ordering like QuickFilterButton, with DispId 0x6803000D shared with the
        /// setter below.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.InteropServices.DispIdAttribute(0x6803000D)]
        [global::System.Runtime.CompilerServices.SpecialNameAttribute()]
        SortOrderButtons get_SortOrderButton();
        
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.InteropServices.DispIdAttribute(0x6803000D)]
        [global::System.Runtime.CompilerServices.SpecialNameAttribute()]
        void set_SortOrderButton([global::System.Runtime.InteropServices.InAttribute()] [global::System.Runtime.InteropServices.OutAttribute()] ref SortOrderButtons p0);
        
        /// <summary>
        /// A bool setting marshaled as VARIANT_BOOL, with the setter declared first.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.InteropServices.DispIdAttribute(0x6803000B)]
        [global::System.Runtime.CompilerServices.SpecialNameAttribute()]
        void set_UsePinBoard([global::System.Runtime.InteropServices.InAttribute()] [global::System.Runtime.InteropServices.OutAttribute()] ref bool p0);
        
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.InteropServices.DispIdAttribute(0x6803000B)]
        [global::System.Runtime.CompilerServices.SpecialNameAttribute()]
        bool get_UsePinBoard();
        
        /// <summary>
        /// Returns a BSTR that the marshaler converts to a managed string, sharing DispId
        /// 0x6803000A with set_ConnectionDetails.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [return: global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)]
        [global::System.Runtime.InteropServices.DispIdAttribute(0x6803000A)]
        [global::System.Runtime.CompilerServices.SpecialNameAttribute()]
        string get_ConnectionDetails();
        
        /// <summary>
        /// The string is sent as a BSTR by reference, so the caller's variable may hold a different
        /// string after the call.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.InteropServices.DispIdAttribute(0x6803000A)]
        [global::System.Runtime.CompilerServices.SpecialNameAttribute()]
        void set_ConnectionDetails([global::System.Runtime.InteropServices.InAttribute()] [global::System.Runtime.InteropServices.OutAttribute()] [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] ref string p0);
        
        /// <summary>
        /// FilterNo and ActiveFilterNo use different DispIds, 0x68030009 and 0x68030008, so they
        /// are two separate short settings, each limited to the 16-bit range.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.InteropServices.DispIdAttribute(0x68030009)]
        [global::System.Runtime.CompilerServices.SpecialNameAttribute()]
        short get_FilterNo();
        
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.InteropServices.DispIdAttribute(0x68030009)]
        [global::System.Runtime.CompilerServices.SpecialNameAttribute()]
        void set_FilterNo([global::System.Runtime.InteropServices.InAttribute()] [global::System.Runtime.InteropServices.OutAttribute()] ref short p0);
        
        /// <summary>
        /// Getter for the second filter number, declared before its setter like FilterNo.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.InteropServices.DispIdAttribute(0x68030008)]
        [global::System.Runtime.CompilerServices.SpecialNameAttribute()]
        short get_ActiveFilterNo();
        
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.InteropServices.DispIdAttribute(0x68030008)]
        [global::System.Runtime.CompilerServices.SpecialNameAttribute()]
        void set_ActiveFilterNo([global::System.Runtime.InteropServices.InAttribute()] [global::System.Runtime.InteropServices.OutAttribute()] ref short p0);
        
        /// <summary>
        /// A short setting whose getter precedes its setter, like the filter numbers above.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.InteropServices.DispIdAttribute(0x68030006)]
        [global::System.Runtime.CompilerServices.SpecialNameAttribute()]
        short get_CurrentOption();
        
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.InteropServices.DispIdAttribute(0x68030006)]
        [global::System.Runtime.CompilerServices.SpecialNameAttribute()]
        void set_CurrentOption([global::System.Runtime.InteropServices.InAttribute()] [global::System.Runtime.InteropServices.OutAttribute()] ref short p0);
        
        /// <summary>
        /// Returns the stored keys as a BSTR converted to a managed string.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [return: global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)]
        [global::System.Runtime.InteropServices.DispIdAttribute(0x68030005)]
        [global::System.Runtime.CompilerServices.SpecialNameAttribute()]
        string get_PreTypedKeys();
        
        /// <summary>
        /// By-ref BSTR in both directions, under DispId 0x68030005 shared with the getter above.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.InteropServices.DispIdAttribute(0x68030005)]
        [global::System.Runtime.CompilerServices.SpecialNameAttribute()]
        void set_PreTypedKeys([global::System.Runtime.InteropServices.InAttribute()] [global::System.Runtime.InteropServices.OutAttribute()] [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] ref string p0);
        
        /// <summary>
        /// Caption is read and written as a BSTR under DispId 0x68030004.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [return: global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)]
        [global::System.Runtime.InteropServices.DispIdAttribute(0x68030004)]
        [global::System.Runtime.CompilerServices.SpecialNameAttribute()]
        string get_Caption();
        
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.InteropServices.DispIdAttribute(0x68030004)]
        [global::System.Runtime.CompilerServices.SpecialNameAttribute()]
        void set_Caption([global::System.Runtime.InteropServices.InAttribute()] [global::System.Runtime.InteropServices.OutAttribute()] [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] ref string p0);
        
        /// <summary>
        /// This getter takes the column number as an In/Out ref short, so it cannot be called with
        /// a literal: the caller needs a variable, such as short col = 2; get_DataType(ref col).
        /// After the call col holds whatever the object left in it.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.InteropServices.DispIdAttribute(0x68030002)]
        [global::System.Runtime.CompilerServices.SpecialNameAttribute()]
        short get_DataType([global::System.Runtime.InteropServices.InAttribute()] [global::System.Runtime.InteropServices.OutAttribute()] ref short ColumnNumber);
        
        /// <summary>
        /// Uses the same by-ref column-number pattern as get_DataType and returns a short.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.InteropServices.DispIdAttribute(0x68030001)]
        [global::System.Runtime.CompilerServices.SpecialNameAttribute()]
        short get_ReturnOrder([global::System.Runtime.InteropServices.InAttribute()] [global::System.Runtime.InteropServices.OutAttribute()] ref short ColumnNumber);
        
        /// <summary>
        /// Indexed like get_DataType, but the result is a BSTR converted to a managed string.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [return: global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)]
        [global::System.Runtime.InteropServices.DispIdAttribute(0x68030000)]
        [global::System.Runtime.CompilerServices.SpecialNameAttribute()]
        string get_ColFormat([global::System.Runtime.InteropServices.InAttribute()] [global::System.Runtime.InteropServices.OutAttribute()] ref short ColumnNumber);
        
        /// <summary>
        /// The SearchOption interface pointer is passed by reference in both directions, so the
        /// caller's variable may refer to a different object when the call returns.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.InteropServices.DispIdAttribute(0x6003001C)]
        void AddSearchOption([global::System.Runtime.InteropServices.InAttribute()] [global::System.Runtime.InteropServices.OutAttribute()] [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.Interface)] ref SearchOption NewSearchOption);
        
        /// <summary>
        /// Unlike AddSearchOption, this takes an object marshaled as a VARIANT. Any value the
        /// marshaler can wrap is accepted: a COM object goes as an interface pointer, and a number
        /// or string goes as the matching VARIANT type.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.InteropServices.DispIdAttribute(0x6003001D)]
        void AddSearchOptionEX([global::System.Runtime.InteropServices.InAttribute()] [global::System.Runtime.InteropServices.OutAttribute()] [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.Struct)] ref object NewSearchOption);
        
        /// <summary>
        /// Without PreserveSig, a failing HRESULT from this or any other method here is turned into
        /// a managed exception instead of being returned.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.InteropServices.DispIdAttribute(0x6003001E)]
        void Clear();
        
        /// <summary>
        /// The bool result arrives as a VARIANT_BOOL and is converted. The SearchModes argument is
        /// In/Out by ref, so the object may change the caller's value.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.InteropServices.DispIdAttribute(0x6003001F)]
        bool SetDefaultSearch([global::System.Runtime.InteropServices.InAttribute()] [global::System.Runtime.InteropServices.OutAttribute()] ref SearchModes SearchMode);
        
        /// <summary>
        /// Same signature as SetDefaultSearch but a separate DispId, 0x60030020, and its own vtable
        /// slot.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.InteropServices.DispIdAttribute(0x60030020)]
        bool SetDefaultSearch2([global::System.Runtime.InteropServices.InAttribute()] [global::System.Runtime.InteropServices.OutAttribute()] ref SearchModes SearchMode);
        
        /// <summary>
        /// The bool result is converted from VARIANT_BOOL; what true or false means is decided by
        /// the COM object.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.InteropServices.DispIdAttribute(0x60030021)]
        bool Show();
        
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.InteropServices.DispIdAttribute(0x60030022)]
        void CallBreakout();
        
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.InteropServices.DispIdAttribute(0x60030025)]
        void ForceUnload();
        
        /// <summary>
        /// The sort order enum is passed by reference, so the caller's variable may be updated.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.InteropServices.DispIdAttribute(0x60030026)]
        void SortSearchOptions([global::System.Runtime.InteropServices.InAttribute()] [global::System.Runtime.InteropServices.OutAttribute()] ref SearchOptionSortOrders SortOrder);
        
        /// <summary>
        /// Col travels as a Collection interface pointer by reference, and strPropertyName as a
        /// VARIANT, so any value type can be supplied. Optional with DefaultParameterValue(false)
        /// marks blnCompareNumeric as omissible with false as its default. The result is a
        /// Collection, which may be a different object from the one passed in.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [return: global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.Interface)]
        [global::System.Runtime.InteropServices.DispIdAttribute(0x60030027)]
        VBA.Collection SortItemCollection([global::System.Runtime.InteropServices.InAttribute()] [global::System.Runtime.InteropServices.OutAttribute()] [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.Interface)] ref VBA.Collection Col, [global::System.Runtime.InteropServices.InAttribute()] [global::System.Runtime.InteropServices.OutAttribute()] [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.Struct)] ref object strPropertyName, [global::System.Runtime.InteropServices.InAttribute()] [global::System.Runtime.InteropServices.OutAttribute()] [global::System.Runtime.InteropServices.OptionalAttribute()] [global::System.Runtime.InteropServices.DefaultParameterValueAttribute(false)] ref bool blnCompareNumeric);
    }
}
#pragma warning restore 1591
