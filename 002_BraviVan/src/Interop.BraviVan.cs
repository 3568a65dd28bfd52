#pragma warning disable CS1591

namespace BraviVan
{
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    
    
    /// <summary>
    /// Interface _database
    /// </summary>
    [Guid("F7B55C5C-1203-4870-B701-E698E78A9E1F")]
    [TypeLibType(4304)]
    [ComImport()]
    [ComConversionLoss()]
    public interface _database
    {
        
        // Methods
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x60030044)]
        bool RunningInIDE();
        
        // Properties
        [MethodImpl(MethodImplOptions.InternalCall)]
        [SpecialName()]
        [DispId(0x68030040)]
        Transaction_Isolation_Levels get_TransactionIsolationLevel([In()] short ConnectionHandle);
        
        /// <summary>
        /// Shares DispId 0x68030040 with the getter above, which makes the two one indexed
        /// property. The connection handle comes first and the new value last, following the COM
        /// convention for property puts. Because the value is passed by ref, the caller must first
        /// store it in a local and then call set_TransactionIsolationLevel(handle, ref level).
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [SpecialName()]
        [DispId(0x68030040)]
        void set_TransactionIsolationLevel([In()] short ConnectionHandle, [In()][Out()] ref Transaction_Isolation_Levels value);
        
        // Properties
        [MethodImpl(MethodImplOptions.InternalCall)]
        [SpecialName()]
        [DispId(0x6803003F)]
        bool get_UpgradeProcess();
        
        /// <summary>
        /// Like the other setters here, the value is marshalled [In][Out] by reference. A literal
        /// such as true cannot be passed directly, and the local may hold a different value after
        /// the call returns.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [SpecialName()]
        [DispId(0x6803003F)]
        void set_UpgradeProcess([In()][Out()] ref bool value);
        
        // Properties
        [MethodImpl(MethodImplOptions.InternalCall)]
        [SpecialName()]
        [DispId(0x6803003D)]
        bool get_NoW3SVCCheck();
        
        /// <summary>
        /// Pairs with get_NoW3SVCCheck through the shared DispId. Calling only one half still
        /// works, because each accessor is an independent COM call.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [SpecialName()]
        [DispId(0x6803003D)]
        void set_NoW3SVCCheck([In()][Out()] ref bool value);
        
        // Properties
        [MethodImpl(MethodImplOptions.InternalCall)]
        [SpecialName()]
        [DispId(0x68030037)]
        bool get_AllowAsync();
        
        /// <summary>
        /// Setter half of the AllowAsync property. The bool is marshalled by reference, so the
        /// caller passes a variable.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [SpecialName()]
        [DispId(0x68030037)]
        void set_AllowAsync([In()][Out()] ref bool value);
        
        // Properties
        [MethodImpl(MethodImplOptions.InternalCall)]
        [SpecialName()]
        [DispId(0x68030030)]
        int get_MDIParentHwnd();
        
        /// <summary>
        /// The window handle travels as a 32-bit int in both getter and setter, so any handle the
        /// caller holds must fit in that width.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [SpecialName()]
        [DispId(0x68030030)]
        void set_MDIParentHwnd([In()][Out()] ref int value);
        
        // Properties
        [MethodImpl(MethodImplOptions.InternalCall)]
        [SpecialName()]
        [DispId(0x6803002D)]
        bool get_CheckForActiveConnections();
        
        /// <summary>
        /// Setter half of CheckForActiveConnections. It keeps the same by-ref calling pattern as
        /// the other boolean setters.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [SpecialName()]
        [DispId(0x6803002D)]
        void set_CheckForActiveConnections([In()][Out()] ref bool value);
        
        // Properties
        [MethodImpl(MethodImplOptions.InternalCall)]
        [SpecialName()]
        [DispId(0x6803002C)]
        [return: MarshalAs(UnmanagedType.Struct)]
        object get_SysDate();
        
        /// <summary>
        /// The value is a VARIANT (UnmanagedType.Struct), so any boxed value can be passed. A boxed
        /// DateTime marshals as a COM DATE, and null marshals as an empty VARIANT.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [SpecialName()]
        [DispId(0x6803002C)]
        void set_SysDate([In()][Out()][MarshalAs(UnmanagedType.Struct)] ref object value);
        
        // Methods
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x60030046)]
        void SetRecID([In()][MarshalAs(UnmanagedType.BStr)] string NewRecID);


        // Properties
        [MethodImpl(MethodImplOptions.InternalCall)]
        [SpecialName()]
        [DispId(0x68030022)]
        short get_StatementConnectionNo([In()][Out()] ref short StatementNo);
        
        // Properties
        [MethodImpl(MethodImplOptions.InternalCall)]
        [SpecialName()]
        [DispId(0x68030021)]
        bool get_StatementAsync([In()][Out()] ref short StatementNo);
        
        // Properties
        [MethodImpl(MethodImplOptions.InternalCall)]
        [SpecialName()]
        [DispId(0x68030020)]
        bool get_UseConnectionScrollCursor();
        
        /// <summary>
        /// The members from here to set_UseConnectionWriteData are get/set pairs of bool
        /// properties. Each pair is bound only by its shared DispId, so changing one DispId breaks
        /// that pairing on the COM side.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [SpecialName()]
        [DispId(0x68030020)]
        void set_UseConnectionScrollCursor([In()][Out()] ref bool value);
        
        // Properties
        [MethodImpl(MethodImplOptions.InternalCall)]
        [SpecialName()]
        [DispId(0x6803001F)]
        bool get_UseConnectionReadData1();
        
        /// <summary>
        /// Same pattern as the other UseConnection setters. The new value is passed by ref and read
        /// back after the call.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [SpecialName()]
        [DispId(0x6803001F)]
        void set_UseConnectionReadData1([In()][Out()] ref bool value);
        
        // Properties
        [MethodImpl(MethodImplOptions.InternalCall)]
        [SpecialName()]
        [DispId(0x6803001E)]
        bool get_UseConnectionReadData2();
        
        /// <summary>
        /// Setter for UseConnectionReadData2, paired by DispId 0x6803001E.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [SpecialName()]
        [DispId(0x6803001E)]
        void set_UseConnectionReadData2([In()][Out()] ref bool value);
        
        // Properties
        [MethodImpl(MethodImplOptions.InternalCall)]
        [SpecialName()]
        [DispId(0x6803001D)]
        bool get_UseConnectionReadData3();
        
        /// <summary>
        /// Setter for UseConnectionReadData3, paired by DispId 0x6803001D.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [SpecialName()]
        [DispId(0x6803001D)]
        void set_UseConnectionReadData3([In()][Out()] ref bool value);
        
        // Properties
        [MethodImpl(MethodImplOptions.InternalCall)]
        [SpecialName()]
        [DispId(0x6803001C)]
        bool get_UseConnectionReadData4();
        
        /// <summary>
        /// Setter for UseConnectionReadData4, paired by DispId 0x6803001C.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [SpecialName()]
        [DispId(0x6803001C)]
        void set_UseConnectionReadData4([In()][Out()] ref bool value);
        
        // Properties
        [MethodImpl(MethodImplOptions.InternalCall)]
        [SpecialName()]
        [DispId(0x6803001B)]
        bool get_UseConnectionBrarerixRead1();
        
        /// <summary>
        /// Setter for UseConnectionBrarerixRead1, paired by DispId 0x6803001B.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [SpecialName()]
        [DispId(0x6803001B)]
        void set_UseConnectionBrarerixRead1([In()][Out()] ref bool value);
        
        // Properties
        [MethodImpl(MethodImplOptions.InternalCall)]
        [SpecialName()]
        [DispId(0x6803001A)]
        bool get_UseConnectionBrarerixRead2();
        
        /// <summary>
        /// Setter for UseConnectionBrarerixRead2, paired by DispId 0x6803001A.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [SpecialName()]
        [DispId(0x6803001A)]
        void set_UseConnectionBrarerixRead2([In()][Out()] ref bool value);
        
        // Properties
        [MethodImpl(MethodImplOptions.InternalCall)]
        [SpecialName()]
        [DispId(0x68030019)]
        bool get_UseConnectionWriteData();
        
        /// <summary>
        /// Setter for UseConnectionWriteData, paired by DispId 0x68030019.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [SpecialName()]
        [DispId(0x68030019)]
        void set_UseConnectionWriteData([In()][Out()] ref bool value);
        
        // Methods
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x60030047)]
        void SetMouse([In()][Out()] ref bool Starting);
        
        /// <summary>
        /// Takes the statement number by value. This differs from get_StatementConnectionNo and
        /// get_StatementAsync above, which take it by ref and therefore need a variable.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x60030048)]
        [return: MarshalAs(UnmanagedType.BStr)]
        string ColumnName([In()] short StatementNo, [In()] short ColumnNo);
        
        /// <summary>
        /// Takes no arguments and returns nothing, so any failure reported by the COM object as a
        /// failing HRESULT reaches the caller as a COMException.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x6003004C)]
        void BreakConnections();
        
        /// <summary>
        /// The parent window handle is a 32-bit int, the same width as the MDIParentHwnd property.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x6003004D)]
        bool MakeConnections([In()] int ParentWindowHandle);
        
        /// <summary>
        /// Returns the short that the Index or StatementNo parameters below take. Omitted arguments
        /// fall back to the declared defaults: StatementOpen(1) sends UseCursors false, CursorName
        /// "", MaxRows 0 and Async false.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x6003004F)]
        short StatementOpen([In()] short ODBCConnectNo, [In()] bool UseCursors = false, [In()][MarshalAs(UnmanagedType.BStr)] string CursorName = "", [In()] int MaxRows = 0, [In()] bool Async = false);
        
        /// <summary>
        /// Takes the same short index that StatementOpen returns.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x60030050)]
        void StatementClose([In()] short Index);
        
        /// <summary>
        /// Takes the same short index type as StatementClose.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x60030051)]
        void StatementRenew([In()] short Index);
        
        /// <summary>
        /// Keyed by a write handle rather than a statement index, and returns a 32-bit int.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x60030052)]
        int GetPKJustGenerated([In()] short WriteHandle);
        
        /// <summary>
        /// StatementNo is passed by ref, so the caller needs a variable. The column type uses
        /// VBA.VbVarType from the VBA interop type library.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x60030055)]
        void BindMem([In()][Out()] ref short StatementNo, [In()] short ColNo, [In()] VBA.VbVarType varType);
        
        /// <summary>
        /// The bool result is the COM method's own return value. A failing HRESULT does not produce
        /// false; it is thrown as a COMException.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x60030057)]
        bool ExecuteSQL([In()] short Index, [In()][MarshalAs(UnmanagedType.BStr)] string SQLStmt);
        
        /// <summary>
        /// Differs from ExecuteSQL only by the optional AutoBind flag, which defaults to false when
        /// omitted.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x6003005A)]
        bool ExecuteSelect([In()] short Index, [In()][MarshalAs(UnmanagedType.BStr)] string SQLStmt, [In()] bool AutoBind = false);
        
        /// <summary>
        /// Takes the same short index and BSTR statement text as ExecuteSelect, but has no AutoBind
        /// option.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x6003005B)]
        bool ExecuteCursorSelect([In()] short Index, [In()][MarshalAs(UnmanagedType.BStr)] string SQLStmt);
        
        /// <summary>
        /// Takes the same short index and BSTR text pair as the Execute methods.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x6003005C)]
        bool Prepare([In()] short Index, [In()][MarshalAs(UnmanagedType.BStr)] string SQLStmt);
        
        /// <summary>
        /// Returns bool per call and takes only the statement index.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x6003005D)]
        bool FetchRow([In()] short Index);
        
        /// <summary>
        /// Both FetchType and RowOffset are [In][Out] by ref, so the caller passes variables and
        /// may find them changed after the call; the short result is separate from those.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x6003005E)]
        short ExtendedFetchRow([In()] short Index, [In()][Out()] ref short FetchType, [In()][Out()] ref int RowOffset);
        
        /// <summary>
        /// Returns a VARIANT. Standard interop maps a VT_NULL result to DBNull.Value and VT_EMPTY
        /// to null, so callers should test for both before casting.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x6003005F)]
        [return: MarshalAs(UnmanagedType.Struct)]
        object GetData([In()] short StatementIndex, [In()] short ColNo);
        
        /// <summary>
        /// Takes no connection or statement handle. Which connections it affects is decided inside
        /// the COM object.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x60030061)]
        void Commit();
        
        /// <summary>
        /// Like Commit, takes no handle.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x60030062)]
        void RollBack();
        
        /// <summary>
        /// Takes and returns a BSTR.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x60030064)]
        [return: MarshalAs(UnmanagedType.BStr)]
        string FormatChar([In()][MarshalAs(UnmanagedType.BStr)] string WorkStr);
        
        /// <summary>
        /// Takes and returns VARIANTs, so the argument can be a boxed DateTime, a string or
        /// DBNull.Value, and the result must be cast by the caller.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x60030065)]
        [return: MarshalAs(UnmanagedType.Struct)]
        object FormatDate([In()][MarshalAs(UnmanagedType.Struct)] object MyDate);
        
        /// <summary>
        /// Same VARIANT-in, VARIANT-out shape as FormatDate.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x60030066)]
        [return: MarshalAs(UnmanagedType.Struct)]
        object FormatDateTime([In()][MarshalAs(UnmanagedType.Struct)] object MyDateTime);
        
        /// <summary>
        /// Takes the number as a BSTR, not as a numeric type, and returns a BSTR.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x60030067)]
        [return: MarshalAs(UnmanagedType.BStr)]
        string FormatNumber([In()][MarshalAs(UnmanagedType.BStr)] string WorkStr);
        
        /// <summary>
        /// VARIANT in and out, like the other Format methods that take object.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x60030068)]
        [return: MarshalAs(UnmanagedType.Struct)]
        object FormatBoolean([In()][MarshalAs(UnmanagedType.Struct)] object MyVal);
        
        /// <summary>
        /// VARIANT in and out, like FormatDate.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x60030069)]
        [return: MarshalAs(UnmanagedType.Struct)]
        object FormatTime([In()][MarshalAs(UnmanagedType.Struct)] object MyTime);
        
        /// <summary>
        /// Both arguments are VARIANTs: passing C# null sends VT_EMPTY, while DBNull.Value sends
        /// VT_NULL. The two are different inputs to the COM side.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x6003006D)]
        [return: MarshalAs(UnmanagedType.Struct)]
        object NotNull([In()][MarshalAs(UnmanagedType.Struct)] object Arg, [In()][MarshalAs(UnmanagedType.Struct)] object Default);
        
        /// <summary>
        /// Returns a 32-bit int, wider than the short statement index it takes.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x6003006E)]
        int RowCount([In()] short Index);
        
        /// <summary>
        /// Takes and returns a BSTR.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x60030070)]
        [return: MarshalAs(UnmanagedType.BStr)]
        string MakeID([In()][MarshalAs(UnmanagedType.BStr)] string Seed);
        
        /// <summary>
        /// Takes no arguments and returns nothing; it works on state held inside the COM object.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x60030072)]
        void IncRecID();
        
        /// <summary>
        /// Both handle arguments are 16-bit shorts, unlike the int window handles used by
        /// MakeConnections.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x60030074)]
        bool IDLogOn([In()] short rHwnd, [In()] short wHwnd);
        
        /// <summary>
        /// Takes a single short handle.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x60030075)]
        void IDLogOff([In()] short dataHwnd);
        
        /// <summary>
        /// Returns a VARIANT that the caller must cast. By contrast, GetServerDate returns a typed
        /// DateTime.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x60030076)]
        [return: MarshalAs(UnmanagedType.Struct)]
        object SysDateTime();
        
        /// <summary>
        /// The two trailing ref parameters are marked [Optional] on a ComImport interface, so C#
        /// callers may omit them. When supplied, they come back filled by the callee, and the
        /// DateTime marshals as a COM DATE.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x60030077)]
        bool DoLogOn([In()][MarshalAs(UnmanagedType.BStr)] string Name, [In()][MarshalAs(UnmanagedType.BStr)] string Password, [In()][Out()][Optional()] ref bool rtnMustChangePassword, [In()][Out()][Optional()] ref DateTime rtnPasswordLastChangedDateTime);
        
        /// <summary>
        /// MyForm is marshalled as IDispatch by ref, so the object passed must be reachable through
        /// IDispatch, and the reference may be replaced on return.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x6003007A)]
        void GetFilterAndSortOrder([In()] short Section, [In()][Out()][MarshalAs(UnmanagedType.IDispatch)] ref object MyForm);
        
        /// <summary>
        /// Takes a section number, a BSTR description and a short sort order, and returns a
        /// VARIANT.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x6003007B)]
        [return: MarshalAs(UnmanagedType.Struct)]
        object SaveFilerAndSortUser([In()] short Section, [In()][MarshalAs(UnmanagedType.BStr)] string FilterDescription, [In()] short SortOrder);
        
        /// <summary>
        /// Returns a typed DateTime, marshalled from a COM DATE.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x6003007C)]
        DateTime GetServerDate();
        
        /// <summary>
        /// Takes no arguments and returns a bool.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x6003007D)]
        bool ReadUserSettings();
        
        /// <summary>
        /// Contents is an [In][Out] VARIANT by ref. The value read comes back through it, while the
        /// bool return is separate.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x6003007E)]
        bool ReadUserSetting([In()][MarshalAs(UnmanagedType.BStr)] string UserID, [In()][MarshalAs(UnmanagedType.BStr)] string Section, [In()][MarshalAs(UnmanagedType.BStr)] string IDKey, [In()][Out()][MarshalAs(UnmanagedType.Struct)] ref object Contents);
        
        /// <summary>
        /// WriteHandle defaults to -1 when omitted.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x6003007F)]
        bool SaveUserSetting([In()][MarshalAs(UnmanagedType.BStr)] string UserID, [In()][MarshalAs(UnmanagedType.BStr)] string Section, [In()][MarshalAs(UnmanagedType.BStr)] string IDKey, [In()][MarshalAs(UnmanagedType.Struct)] object Contents, [In()] short WriteHandle = -1);
        
        /// <summary>
        /// Takes no arguments and returns a bool, like ReadUserSettings.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x60030080)]
        bool ReadSystemSettings();
        
        /// <summary>
        /// Default is an optional VARIANT whose declared default is an empty string, so
        /// ReadSysData("A", "B") passes "" as the third argument.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x60030081)]
        [return: MarshalAs(UnmanagedType.Struct)]
        object ReadSysData([In()][MarshalAs(UnmanagedType.BStr)] string Section, [In()][MarshalAs(UnmanagedType.BStr)] string IDKey, [In()][Optional()][DefaultParameterValue("")][MarshalAs(UnmanagedType.Struct)] object Default);
        
        /// <summary>
        /// When omitted, Description is "", DisplayOrder is -255.0 and WriteHandle is -1.
        /// WriteHandle is [In][Out] by ref, so a supplied variable may be updated.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x60030082)]
        bool SaveSysData([In()][MarshalAs(UnmanagedType.BStr)] string Section, [In()][MarshalAs(UnmanagedType.BStr)] string IDKey, [In()][MarshalAs(UnmanagedType.Struct)] object Contents, [In()][Optional()][DefaultParameterValue("")][MarshalAs(UnmanagedType.BStr)] string Description, [In()][Optional()][DefaultParameterValue(-255d)] double DisplayOrder, [In()][Out()][Optional()][DefaultParameterValue((short)(-1))] ref short WriteHandle);
        
        /// <summary>
        /// Converts a double to a BSTR.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x60030083)]
        [return: MarshalAs(UnmanagedType.BStr)]
        string ToMoney([In()] double Value);
        
        /// <summary>
        /// Same double-to-BSTR shape as ToMoney.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x60030084)]
        [return: MarshalAs(UnmanagedType.BStr)]
        string ToInventoryMoney([In()] double Value);
        
        /// <summary>
        /// Returns a 16-bit count.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x60030085)]
        short CountActiveUsers();
        
        /// <summary>
        /// Both parameters are by-ref outputs alongside the bool result: CalCount receives a short
        /// and lErrorString a BSTR.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x60030086)]
        bool CountUsedCals([In()][Out()] ref short CalCount, [In()][Out()][MarshalAs(UnmanagedType.BStr)] ref string lErrorString);
        
        /// <summary>
        /// The window handle here is a 16-bit short.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x60030089)]
        bool DumpDatabaseLog([In()] short Hwnd);
        
        /// <summary>
        /// Major and Minor are 16-bit shorts.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x6003008A)]
        bool CheckBrarerixVersion([In()] short Major, [In()] short Minor);
        
        /// <summary>
        /// Release defaults to 0, so CheckBrarerixVersionFull(2, 5) sends 2, 5, 0.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x6003008B)]
        bool CheckBrarerixVersionFull([In()] short Major, [In()] short Minor, [In()] short Release = 0);
        
        /// <summary>
        /// TypeLibFuncFlags.FHidden marks the member as hidden in the type library. It stays callable; only
        /// object browsers leave it out.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [TypeLibFunc(TypeLibFuncFlags.FHidden)]
        [DispId(0x6003008C)]
        void DisableCheckBrarerixVersion();
        
        /// <summary>
        /// Returns a bool; the Close, Commit and RollBack members below take no arguments.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x6003008D)]
        bool ClientWriteCommitOpen();
        
        /// <summary>
        /// Takes no arguments and returns nothing.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x6003008E)]
        void ClientWriteCommitClose();
        
        /// <summary>
        /// Takes no arguments and returns nothing.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x6003008F)]
        void ClientWriteCommitCommit();
        
        /// <summary>
        /// Takes no arguments and returns nothing.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x60030090)]
        void ClientWriteCommitRollBack();
        
        /// <summary>
        /// Distance and MaxLen are [In][Out] by ref, so both must be variables. The result is a
        /// VARIANT rather than a typed string.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x60030091)]
        [return: MarshalAs(UnmanagedType.Struct)]
        object AsciiInc([In()][MarshalAs(UnmanagedType.BStr)] string Seed, [In()][Out()] ref short Distance, [In()][Out()] ref short MaxLen);
        
        /// <summary>
        /// Returns a BSTR.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x60030092)]
        [return: MarshalAs(UnmanagedType.BStr)]
        string NewGUID();
        
        /// <summary>
        /// The four by-ref VARIANT parameters are filled by the callee. When omitted,
        /// OverrideDestinationFileName is "" and GetFileBinary is true.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x60030093)]
        bool GetFileToFileSystem([In()][MarshalAs(UnmanagedType.BStr)] string SY_FileID, [In()][Out()][MarshalAs(UnmanagedType.Struct)] ref object PhysicalFileName, [In()][Out()][MarshalAs(UnmanagedType.Struct)] ref object FullPhysicalFileName, [In()][Out()][MarshalAs(UnmanagedType.Struct)] ref object FileDescription, [In()][Out()][MarshalAs(UnmanagedType.Struct)] ref object FileInDB, [In()][MarshalAs(UnmanagedType.BStr)] string OverrideDestinationFileName = "", [In()] bool GetFileBinary = true);
        
        /// <summary>
        /// SY_FileID is a by-ref VARIANT that the callee can set. PutFileBinary defaults to true
        /// when omitted.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x60030094)]
        bool PutFileFromFileSystem([In()][MarshalAs(UnmanagedType.BStr)] string PhysicalFileName, [In()][MarshalAs(UnmanagedType.BStr)] string FullPhysicalFileName, [In()][MarshalAs(UnmanagedType.BStr)] string FileDescription, [In()] bool FileInDB, [In()][Out()][MarshalAs(UnmanagedType.Struct)] ref object SY_FileID, [In()] bool PutFileBinary = true);

        /// <summary>
        /// FileByteArray is a SAFEARRAY passed by ref, so the callee may hand back a different
        /// array instance than the one passed in.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x60030095)]
        bool LoadFileBinary([In()][MarshalAs(UnmanagedType.BStr)] string FullPhysicalFileName, [In()][Out()] ref Array FileByteArray);
        
        /// <summary>
        /// Same by-ref SAFEARRAY output as LoadFileBinary, keyed by a BSTR file ID.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x60030096)]
        bool GetFileToByteArray([In()][MarshalAs(UnmanagedType.BStr)] string FileID, [In()][Out()] ref Array FileByteArray);
        
        /// <summary>
        /// Takes both the byte array and SY_FileID by ref, so either may be replaced or changed by
        /// the callee.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(0x60030097)]
        bool PutFileFromByteArray([In()][MarshalAs(UnmanagedType.BStr)] string PhysicalFileName, [In()][MarshalAs(UnmanagedType.BStr)] string FullPhysicalFileName, [In()][MarshalAs(UnmanagedType.BStr)] string FileDescription, [In()] bool FileInDB, [In()][Out()][MarshalAs(UnmanagedType.Struct)] ref object SY_FileID, [In()][Out()] ref Array FileByteArray);
    }
}
#pragma warning restore CS1591
