/*
 * Declares a creatable COM class whose members are all extern: none has a managed body, and the
 * runtime forwards each call to the COM object registered under the class GUID, marshalling
 * arguments on the way. Strings cross as BSTR, object parameters and results cross as VARIANT, and
 * bool, short, int, double and DateTime map to their COM counterparts. Properties appear as
 * get_/set_ method pairs that share one DispId, and each setter takes its value by ref. Events are
 * published through the __database source interface, which managed code reaches through
 * __database_Event. A failing HRESULT from any call surfaces in managed code as an exception, not
 * as a return value.
 */
namespace BraviVan
{
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    /// <summary>
    /// Guid is the CLSID the runtime uses to create the COM object when this class is constructed
    /// with new. ClassInterfaceType.None generates no class interface, so COM clients see only
    /// _database, database and the event interface. The ComSourceInterfaces string lists event
    /// interfaces separated by NUL characters, and the trailing double NUL ends that list.
    /// FCanCreate marks the class as creatable in the type library.
    /// </summary>
    [Guid("9A906249-746A-420C-B9C1-0A135C4D24DD"), ClassInterface(ClassInterfaceType.None), ComSourceInterfaces("BraviVan.__database\0\0"), ComImport, TypeLibType(TypeLibTypeFlags.FCanCreate)]
    public class databaseClass : _database, database, __database_Event
    {
        /// <summary>
        /// Takes no arguments and returns a COM boolean converted to bool by the marshaller.
        /// </summary>
        [DispId(0x60030044), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern bool RunningInIDE();
        /// <summary>
        /// Getter of an indexed property: ConnectionHandle is the index, so each connection handle
        /// can report its own isolation level.
        /// </summary>
        [SpecialName, DispId(0x68030040), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern Transaction_Isolation_Levels get_TransactionIsolationLevel([In] short ConnectionHandle);
        /// <summary>
        /// Shares DispId 0x68030040 with the getter, so COM sees a single property. The index
        /// argument must come before the value, as COM property setters expect, and the value is
        /// passed by ref, so callers must supply a variable, not a literal.
        /// </summary>
        [SpecialName, DispId(0x68030040), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern void set_TransactionIsolationLevel([In] short ConnectionHandle, [In, Out] ref Transaction_Isolation_Levels p1);
        /// <summary>
        /// UpgradeProcess and the following boolean properties each follow the same get_/set_
        /// pattern with one shared DispId per pair and no index argument.
        /// </summary>
        [SpecialName, DispId(0x6803003f), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern bool get_UpgradeProcess();
        [SpecialName, DispId(0x6803003f), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern void set_UpgradeProcess([In, Out] ref bool p0);
        /// <summary>
        /// NoW3SVCCheck is read and written as a plain bool through this pair.
        /// </summary>
        [SpecialName, DispId(0x6803003d), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern bool get_NoW3SVCCheck();
        [SpecialName, DispId(0x6803003d), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern void set_NoW3SVCCheck([In, Out] ref bool p0);
        /// <summary>
        /// AllowAsync is one of two async settings here; StatementAsync, further down, is read per
        /// statement instead.
        /// </summary>
        [SpecialName, DispId(0x68030037), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern bool get_AllowAsync();
        [SpecialName, DispId(0x68030037), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern void set_AllowAsync([In, Out] ref bool p0);
        /// <summary>
        /// The value is a 32-bit int, the same type MakeConnections takes for ParentWindowHandle.
        /// </summary>
        [SpecialName, DispId(0x68030030), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern int get_MDIParentHwnd();
        [SpecialName, DispId(0x68030030), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern void set_MDIParentHwnd([In, Out] ref int p0);
        /// <summary>
        /// CheckForActiveConnections has a getter and a setter like the other flags; its value
        /// comes entirely from the COM side.
        /// </summary>
        [SpecialName, DispId(0x6803002d), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern bool get_CheckForActiveConnections();
        [SpecialName, DispId(0x6803002d), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern void set_CheckForActiveConnections([In, Out] ref bool p0);
        /// <summary>
        /// Returned as a VARIANT, so the managed caller receives whatever variant type the COM
        /// object stores and must cast it. A date usually arrives as a boxed DateTime, but this
        /// declaration does not guarantee it.
        /// </summary>
        [SpecialName, DispId(0x6803002c), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.Struct)]
        public virtual extern object get_SysDate();
        /// <summary>
        /// Passing a C# null here marshals as an empty VARIANT, and DBNull.Value marshals as a
        /// VARIANT null; the two reach the COM object as different values.
        /// </summary>
        [SpecialName, DispId(0x6803002c), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern void set_SysDate([In, Out, MarshalAs(UnmanagedType.Struct)] ref object p0);
        /// <summary>
        /// The argument crosses as a BSTR; the wrapper passes it through without changing it.
        /// </summary>
        [DispId(0x60030046), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern void SetRecID([MarshalAs(UnmanagedType.BStr)][In] string NewRecID);
        /// <summary>
        /// Read-only indexed property: it has no setter, and StatementNo is the index, passed by
        /// ref, so it must be a short variable.
        /// </summary>
        [SpecialName, DispId(0x68030022), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern short get_StatementConnectionNo([In, Out] ref short StatementNo);
        /// <summary>
        /// Another read-only property indexed by a statement number passed by ref, returning one
        /// bool per statement.
        /// </summary>
        [SpecialName, DispId(0x68030021), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern bool get_StatementAsync([In, Out] ref short StatementNo);
        /// <summary>
        /// UseConnectionScrollCursor starts a run of boolean connection-selection properties, each
        /// with its own DispId, counting down from 0x68030020 to 0x68030019.
        /// </summary>
        [SpecialName, DispId(0x68030020), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern bool get_UseConnectionScrollCursor();
        [SpecialName, DispId(0x68030020), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern void set_UseConnectionScrollCursor([In, Out] ref bool p0);
        /// <summary>
        /// The four ReadData properties differ only by suffix and DispId; the suffix is the only
        /// thing that picks which property is read or written.
        /// </summary>
        [SpecialName, DispId(0x6803001f), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern bool get_UseConnectionReadData1();
        [SpecialName, DispId(0x6803001f), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern void set_UseConnectionReadData1([In, Out] ref bool p0);
        [SpecialName, DispId(0x6803001e), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern bool get_UseConnectionReadData2();
        [SpecialName, DispId(0x6803001e), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern void set_UseConnectionReadData2([In, Out] ref bool p0);
        [SpecialName, DispId(0x6803001d), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern bool get_UseConnectionReadData3();
        [SpecialName, DispId(0x6803001d), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern void set_UseConnectionReadData3([In, Out] ref bool p0);
        [SpecialName, DispId(0x6803001c), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern bool get_UseConnectionReadData4();
        [SpecialName, DispId(0x6803001c), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern void set_UseConnectionReadData4([In, Out] ref bool p0);
        /// <summary>
        /// The two BrarerixRead properties follow the same pattern as the ReadData ones.
        /// </summary>
        [SpecialName, DispId(0x6803001b), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern bool get_UseConnectionBrarerixRead1();
        [SpecialName, DispId(0x6803001b), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern void set_UseConnectionBrarerixRead1([In, Out] ref bool p0);
        [SpecialName, DispId(0x6803001a), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern bool get_UseConnectionBrarerixRead2();
        [SpecialName, DispId(0x6803001a), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern void set_UseConnectionBrarerixRead2([In, Out] ref bool p0);
        /// <summary>
        /// UseConnectionWriteData ends the run of connection flags.
        /// </summary>
        [SpecialName, DispId(0x68030019), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern bool get_UseConnectionWriteData();
        [SpecialName, DispId(0x68030019), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern void set_UseConnectionWriteData([In, Out] ref bool p0);
        /// <summary>
        /// Starting is passed by ref, so the caller needs a bool variable, and the COM side can
        /// write a value back into it.
        /// </summary>
        [DispId(0x60030047), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern void SetMouse([In, Out] ref bool Starting);
        /// <summary>
        /// Takes a statement number and a column number as shorts and returns the column name as a
        /// string converted from BSTR.
        /// </summary>
        [DispId(0x60030048), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string ColumnName([In] short StatementNo, [In] short ColumnNo);
        /// <summary>
        /// Takes no arguments and returns nothing, so failure can only surface as an exception.
        /// </summary>
        [DispId(0x6003004c), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern void BreakConnections();
        /// <summary>
        /// The handle is passed by value as a 32-bit int; the bool result is the only success
        /// signal apart from exceptions.
        /// </summary>
        [DispId(0x6003004d), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern bool MakeConnections([In] int ParentWindowHandle);
        /// <summary>
        /// The optional defaults are copied into each C# call site. For example, StatementOpen(1)
        /// compiles as StatementOpen(1, false, "", 0, false). The short result is the number the
        /// other statement methods take as Index or StatementNo.
        /// </summary>
        [DispId(0x6003004f), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern short StatementOpen([In] short ODBCConnectNo, [In] bool UseCursors = false, [MarshalAs(UnmanagedType.BStr)][In] string CursorName = "", [In] int MaxRows = 0, [In] bool Async = false);
        /// <summary>
        /// Takes the short statement index and returns nothing.
        /// </summary>
        [DispId(0x60030050), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern void StatementClose([In] short Index);
        /// <summary>
        /// StatementRenew takes the same short index as StatementClose.
        /// </summary>
        [DispId(0x60030051), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern void StatementRenew([In] short Index);
        /// <summary>
        /// Takes a short WriteHandle, the same type SaveUserSetting and SaveSysData accept as
        /// WriteHandle, and returns an int.
        /// </summary>
        [DispId(0x60030052), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern int GetPKJustGenerated([In] short WriteHandle);
        /// <summary>
        /// StatementNo is by ref, unlike ColNo. varType is the VbVarType enum from the VBA type
        /// library, so the requested column type is expressed with VBA variant-type codes.
        /// </summary>
        [DispId(0x60030055), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern void BindMem([In, Out] ref short StatementNo, [In] short ColNo, [In] VBA.VbVarType varType);
        /// <summary>
        /// ExecuteSQL and the three methods after it take a short statement index plus SQL text
        /// that crosses unchanged as a BSTR; each reports its outcome as a bool.
        /// </summary>
        [DispId(0x60030057), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern bool ExecuteSQL([In] short Index, [MarshalAs(UnmanagedType.BStr)][In] string SQLStmt);
        /// <summary>
        /// AutoBind defaults to false, so a two-argument call passes false.
        /// </summary>
        [DispId(0x6003005a), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern bool ExecuteSelect([In] short Index, [MarshalAs(UnmanagedType.BStr)][In] string SQLStmt, [In] bool AutoBind = false);
        /// <summary>
        /// Has the same signature as ExecuteSQL: a statement index and SQL text, with a bool
        /// result.
        /// </summary>
        [DispId(0x6003005b), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern bool ExecuteCursorSelect([In] short Index, [MarshalAs(UnmanagedType.BStr)][In] string SQLStmt);
        /// <summary>
        /// Prepare also takes a statement index and SQL text and returns a bool.
        /// </summary>
        [DispId(0x6003005c), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern bool Prepare([In] short Index, [MarshalAs(UnmanagedType.BStr)][In] string SQLStmt);
        /// <summary>
        /// Returns a bool per call, so a caller can loop on it while it returns true.
        /// </summary>
        [DispId(0x6003005d), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern bool FetchRow([In] short Index);
        /// <summary>
        /// FetchType and RowOffset are both by ref: they supply the request, and the COM side may
        /// also write values back into them. The short result is returned separately.
        /// </summary>
        [DispId(0x6003005e), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern short ExtendedFetchRow([In] short Index, [In, Out] ref short FetchType, [In, Out] ref int RowOffset);
        /// <summary>
        /// The cell value comes back as a VARIANT, so a column's value arrives as an object whose
        /// runtime type depends on the COM side.
        /// </summary>
        [DispId(0x6003005f), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.Struct)]
        public virtual extern object GetData([In] short StatementIndex, [In] short ColNo);
        /// <summary>
        /// Commit and RollBack take no handle or connection argument.
        /// </summary>
        [DispId(0x60030061), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern void Commit();
        [DispId(0x60030062), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern void RollBack();
        /// <summary>
        /// FormatChar and FormatNumber take and return BSTR strings, while the date, time and
        /// boolean formatters below use VARIANTs on both sides.
        /// </summary>
        [DispId(0x60030064), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string FormatChar([MarshalAs(UnmanagedType.BStr)][In] string WorkStr);
        /// <summary>
        /// A null object argument marshals as an empty VARIANT, not as a date.
        /// </summary>
        [DispId(0x60030065), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.Struct)]
        public virtual extern object FormatDate([MarshalAs(UnmanagedType.Struct)][In] object MyDate);
        /// <summary>
        /// FormatDateTime has the same VARIANT-in, VARIANT-out shape as FormatDate.
        /// </summary>
        [DispId(0x60030066), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.Struct)]
        public virtual extern object FormatDateTime([MarshalAs(UnmanagedType.Struct)][In] object MyDateTime);
        /// <summary>
        /// Takes the number as a string, not as a numeric type.
        /// </summary>
        [DispId(0x60030067), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string FormatNumber([MarshalAs(UnmanagedType.BStr)][In] string WorkStr);
        /// <summary>
        /// FormatBoolean takes and returns VARIANTs, so a bool argument is boxed.
        /// </summary>
        [DispId(0x60030068), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.Struct)]
        public virtual extern object FormatBoolean([MarshalAs(UnmanagedType.Struct)][In] object MyVal);
        /// <summary>
        /// FormatTime also uses VARIANTs on both sides.
        /// </summary>
        [DispId(0x60030069), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.Struct)]
        public virtual extern object FormatTime([MarshalAs(UnmanagedType.Struct)][In] object MyTime);
        /// <summary>
        /// Arg, Default and the result are all VARIANTs. A C# null for Arg reaches the COM side as
        /// empty, and DBNull.Value reaches it as a VARIANT null.
        /// </summary>
        [DispId(0x6003006d), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.Struct)]
        public virtual extern object NotNull([MarshalAs(UnmanagedType.Struct)][In] object Arg, [MarshalAs(UnmanagedType.Struct)][In] object Default);
        /// <summary>
        /// Takes a short statement index and returns the count as a 32-bit int.
        /// </summary>
        [DispId(0x6003006e), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern int RowCount([In] short Index);
        /// <summary>
        /// Seed goes in as a BSTR and the result comes back as a new string.
        /// </summary>
        [DispId(0x60030070), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string MakeID([MarshalAs(UnmanagedType.BStr)][In] string Seed);
        /// <summary>
        /// Takes no arguments and works on state held inside the COM object, the same object
        /// SetRecID writes to.
        /// </summary>
        [DispId(0x60030072), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern void IncRecID();
        /// <summary>
        /// Both handles are shorts, and IDLogOff takes one short as well.
        /// </summary>
        [DispId(0x60030074), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern bool IDLogOn([In] short rHwnd, [In] short wHwnd);
        [DispId(0x60030075), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern void IDLogOff([In] short dataHwnd);
        /// <summary>
        /// The result is a VARIANT, unlike GetServerDate, which is typed as DateTime.
        /// </summary>
        [DispId(0x60030076), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.Struct)]
        public virtual extern object SysDateTime();
        /// <summary>
        /// Name and Password cross as BSTRs. rtnMustChangePassword and
        /// rtnPasswordLastChangedDateTime are by ref, so the COM side can write results into them;
        /// the DateTime marshals as a COM DATE.
        /// </summary>
        [DispId(0x60030077), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern bool DoLogOn([MarshalAs(UnmanagedType.BStr)][In] string Name, [MarshalAs(UnmanagedType.BStr)][In] string Password, [Optional, In, Out] ref bool rtnMustChangePassword, [In, Out, Optional] ref DateTime rtnPasswordLastChangedDateTime);
        /// <summary>
        /// MyForm is marshalled as IDispatch, so the object passed must expose a dispatch
        /// interface, and it is by ref, so the COM side may replace it.
        /// </summary>
        [DispId(0x6003007a), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern void GetFilterAndSortOrder([In] short Section, [In, Out, MarshalAs(UnmanagedType.IDispatch)] ref object MyForm);
        /// <summary>
        /// Returns a VARIANT, so the caller must check the runtime type before using the result.
        /// </summary>
        [DispId(0x6003007b), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.Struct)]
        public virtual extern object SaveFilerAndSortUser([In] short Section, [MarshalAs(UnmanagedType.BStr)][In] string FilterDescription, [In] short SortOrder);
        /// <summary>
        /// The result is declared as DateTime, so the marshaller converts the COM DATE directly.
        /// </summary>
        [DispId(0x6003007c), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern DateTime GetServerDate();
        /// <summary>
        /// Has no arguments and reports success only as a bool.
        /// </summary>
        [DispId(0x6003007d), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern bool ReadUserSettings();
        /// <summary>
        /// Contents is a VARIANT by ref that receives the stored value; the bool result reports
        /// success.
        /// </summary>
        [DispId(0x6003007e), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern bool ReadUserSetting([MarshalAs(UnmanagedType.BStr)][In] string UserID, [MarshalAs(UnmanagedType.BStr)][In] string Section, [MarshalAs(UnmanagedType.BStr)][In] string IDKey, [In, Out, MarshalAs(UnmanagedType.Struct)] ref object Contents);
        /// <summary>
        /// WriteHandle defaults to -1, so a four-argument call passes -1.
        /// </summary>
        [DispId(0x6003007f), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern bool SaveUserSetting([MarshalAs(UnmanagedType.BStr)][In] string UserID, [MarshalAs(UnmanagedType.BStr)][In] string Section, [In, MarshalAs(UnmanagedType.BStr)] string IDKey, [In, MarshalAs(UnmanagedType.Struct)] object Contents, [In] short WriteHandle = -1);
        /// <summary>
        /// ReadSystemSettings has the same shape as ReadUserSettings: no arguments and a bool
        /// result.
        /// </summary>
        [DispId(0x60030080), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern bool ReadSystemSettings();
        /// <summary>
        /// The default is given through Optional and DefaultParameterValue, so an omitted Default
        /// reaches the COM side as a VARIANT holding an empty string.
        /// </summary>
        [DispId(0x60030081), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.Struct)]
        public virtual extern object ReadSysData([MarshalAs(UnmanagedType.BStr)][In] string Section, [MarshalAs(UnmanagedType.BStr)][In] string IDKey, [In, Optional, DefaultParameterValue(""), MarshalAs(UnmanagedType.Struct)] object Default);
        /// <summary>
        /// The defaults are written as attributes because C# syntax allows no default value on a
        /// ref parameter such as WriteHandle. An omitted call passes "" for Description, -255.0 for
        /// DisplayOrder and -1 for WriteHandle.
        /// </summary>
        [DispId(0x60030082), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern bool SaveSysData([MarshalAs(UnmanagedType.BStr)][In] string Section, [MarshalAs(UnmanagedType.BStr)][In] string IDKey, [MarshalAs(UnmanagedType.Struct)][In] object Contents, [In, MarshalAs(UnmanagedType.BStr), Optional, DefaultParameterValue("")] string Description, [In, Optional, DefaultParameterValue(-255d)] double DisplayOrder, [In, Out, Optional, DefaultParameterValue((short)(-1))] ref short WriteHandle);
        /// <summary>
        /// ToMoney and ToInventoryMoney take a double and return a BSTR string.
        /// </summary>
        [DispId(0x60030083), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string ToMoney([In] double Value);
        /// <summary>
        /// Has the same signature as ToMoney.
        /// </summary>
        [DispId(0x60030084), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string ToInventoryMoney([In] double Value);
        /// <summary>
        /// The count is returned as a 16-bit short.
        /// </summary>
        [DispId(0x60030085), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern short CountActiveUsers();
        /// <summary>
        /// CalCount and lErrorString are by ref outputs; the bool result says how to read them.
        /// </summary>
        [DispId(0x60030086), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern bool CountUsedCals([In, Out] ref short CalCount, [In, Out, MarshalAs(UnmanagedType.BStr)] ref string lErrorString);
        /// <summary>
        /// Takes a short Hwnd, unlike MakeConnections, which takes an int handle.
        /// </summary>
        [DispId(0x60030089), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern bool DumpDatabaseLog([In] short Hwnd);
        /// <summary>
        /// Takes two shorts and returns a bool.
        /// </summary>
        [DispId(0x6003008a), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern bool CheckBrarerixVersion([In] short Major, [In] short Minor);
        /// <summary>
        /// Release defaults to 0, so a two-argument call passes 0 as the third value.
        /// </summary>
        [DispId(0x6003008b), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern bool CheckBrarerixVersionFull([In] short Major, [In] short Minor, [In] short Release = 0);
        /// <summary>
        /// FHidden hides the method from type-library browsers, but it can still be called.
        /// </summary>
        [DispId(0x6003008c), TypeLibFunc(TypeLibFuncFlags.FHidden), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern void DisableCheckBrarerixVersion();
        /// <summary>
        /// Only the Open method of this group returns a bool; Close, Commit and RollBack return
        /// nothing, so their failures show only as exceptions.
        /// </summary>
        [DispId(0x6003008d), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern bool ClientWriteCommitOpen();
        [DispId(0x6003008e), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern void ClientWriteCommitClose();
        [DispId(0x6003008f), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern void ClientWriteCommitCommit();
        [DispId(0x60030090), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern void ClientWriteCommitRollBack();
        /// <summary>
        /// Distance and MaxLen are by ref shorts, and the result is a VARIANT, not a string.
        /// </summary>
        [DispId(0x60030091), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.Struct)]
        public virtual extern object AsciiInc([MarshalAs(UnmanagedType.BStr)][In] string Seed, [In, Out] ref short Distance, [In, Out] ref short MaxLen);
        /// <summary>
        /// Returns a BSTR string.
        /// </summary>
        [DispId(0x60030092), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string NewGUID();
        /// <summary>
        /// PhysicalFileName, FullPhysicalFileName, FileDescription and FileInDB are VARIANT outputs
        /// by ref. OverrideDestinationFileName defaults to "" and GetFileBinary to true.
        /// </summary>
        [DispId(0x60030093), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern bool GetFileToFileSystem([MarshalAs(UnmanagedType.BStr)][In] string SY_FileID, [In, Out, MarshalAs(UnmanagedType.Struct)] ref object PhysicalFileName, [In, Out, MarshalAs(UnmanagedType.Struct)] ref object FullPhysicalFileName, [In, Out, MarshalAs(UnmanagedType.Struct)] ref object FileDescription, [In, Out, MarshalAs(UnmanagedType.Struct)] ref object FileInDB, [MarshalAs(UnmanagedType.BStr)][In] string OverrideDestinationFileName = "", [In] bool GetFileBinary = true);
        /// <summary>
        /// SY_FileID is a VARIANT by ref that the COM side can fill. PutFileBinary defaults to
        /// true.
        /// </summary>
        [DispId(0x60030094), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern bool PutFileFromFileSystem([MarshalAs(UnmanagedType.BStr)][In] string PhysicalFileName, [MarshalAs(UnmanagedType.BStr)][In] string FullPhysicalFileName, [MarshalAs(UnmanagedType.BStr)][In] string FileDescription, [In] bool FileInDB, [MarshalAs(UnmanagedType.Struct)][In, Out] ref object SY_FileID, [In] bool PutFileBinary = true);
        /// <summary>
        /// FileByteArray is a System.Array by ref, marshalled as a SAFEARRAY; the COM side may
        /// replace the array, so the caller must reread the variable after the call.
        /// </summary>
        [DispId(0x60030095), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern bool LoadFileBinary([MarshalAs(UnmanagedType.BStr)][In] string FullPhysicalFileName, [In, Out] ref Array FileByteArray);
        /// <summary>
        /// Uses the same by-ref array contract as LoadFileBinary, but the source is identified by
        /// FileID.
        /// </summary>
        [DispId(0x60030096), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern bool GetFileToByteArray([MarshalAs(UnmanagedType.BStr)][In] string FileID, [In, Out] ref Array FileByteArray);
        /// <summary>
        /// Takes the file metadata by value, reads bytes from FileByteArray, and can write an
        /// identifier back through SY_FileID.
        /// </summary>
        [DispId(0x60030097), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        public virtual extern bool PutFileFromByteArray([MarshalAs(UnmanagedType.BStr)][In] string PhysicalFileName, [MarshalAs(UnmanagedType.BStr)][In] string FullPhysicalFileName, [MarshalAs(UnmanagedType.BStr)][In] string FileDescription, [In] bool FileInDB, [MarshalAs(UnmanagedType.Struct)][In, Out] ref object SY_FileID, [In, Out] ref Array FileByteArray);
    }
}
