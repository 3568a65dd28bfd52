/*
 * Declares the managed face of a COM database object, so .NET code can reach it through the
 * runtime's COM wrapper. No member has a managed body. Each call is routed by its DispId, and by
 * its slot in declaration order, to the COM object, and all state lives on that object. The
 * runtime marshals strings as BSTRs, Struct-marked values as VARIANTs surfaced as object, and
 * interface-typed members as COM pointers. Callers cast one COM object to this interface and then
 * use its connection, statement, fetch, settings, formatting and file calls on that same instance.
 */
namespace BraviVan
{
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    /// <summary>
    /// ComImport with this Guid makes the runtime QueryInterface for that IID whenever an object is
    /// cast to this interface, so a changed Guid makes the cast fail. No InterfaceType is given, so
    /// the interface is treated as dual. The declaration order below must therefore match the COM
    /// object's vtable slot for slot, after the IDispatch methods; moving, adding or removing a
    /// member shifts every later call onto the wrong slot. FHidden only hides the interface from
    /// type-library browsers. Because PreserveSig is not set, a failing HRESULT from any member
    /// surfaces as an exception rather than as a return value.
    /// </summary>
    [ComImport, TypeLibType(TypeLibTypeFlags.FHidden), Guid("350850E5-F284-4BB0-8BE1-7E5426426F8E"), ComConversionLoss]
    public interface database___v0
    {
        /// <summary>
        /// The getter and setter carry the same DispId as the property, so a late-bound get and put
        /// reach the same COM member. The In on the setter's value means nothing is copied back to
        /// the caller.
        /// </summary>
        [DispId(0x40030002)]
        bool UseADO { [DispId(0x40030002), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; [DispId(0x40030002), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] [param: In] set; }

        /// <summary>
        /// Marshalled as a COM interface pointer in both directions. The getter hands back a
        /// runtime wrapper around the ADODB connection, and the setter passes the underlying
        /// pointer of the wrapper it is given.
        /// </summary>
        [DispId(0x40030003)]
        ADODB.Connection ADOConnectionObject
        {
            [return: MarshalAs(UnmanagedType.Interface)]
            [DispId(0x40030003), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
            get;
            [DispId(0x40030003), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
            [param: In, MarshalAs(UnmanagedType.Interface)]
            set; }

        /// <summary>
        /// Uses the same interface-pointer marshaling as ADOConnectionObject. UserSettings, Store
        /// and AddOnOptions below follow the same read-write pattern, each with its own DispId.
        /// </summary>
        [DispId(0x40030004)]
        clsSystemSettings SystemSettings
        {
            [return: MarshalAs(UnmanagedType.Interface)]
            [DispId(0x40030004), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
            get;
            [DispId(0x40030004), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
            [param: In, MarshalAs(UnmanagedType.Interface)]
            set; }

        [DispId(0x40030005)]
        clsUserSettings UserSettings
        {
            [return: MarshalAs(UnmanagedType.Interface)]
            [DispId(0x40030005), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
            get;
            [DispId(0x40030005), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
            [param: In, MarshalAs(UnmanagedType.Interface)]
            set; }

        /// <summary>
        /// The property is named Store while its type is clsStores; late-bound callers must use the
        /// name Store.
        /// </summary>
        [DispId(0x4003000A)]
        clsStores Store
        {
            [return: MarshalAs(UnmanagedType.Interface)]
            [DispId(0x4003000A), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
            get;
            [DispId(0x4003000A), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
            [param: In, MarshalAs(UnmanagedType.Interface)]
            set; }

        [DispId(0x40030057)]
        clsOptions AddOnOptions
        {
            [return: MarshalAs(UnmanagedType.Interface)]
            [DispId(0x40030057), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
            get;
            [DispId(0x40030057), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
            [param: In, MarshalAs(UnmanagedType.Interface)]
            set; }

        /// <summary>
        /// A method rather than a property, with its own DispId and no arguments; the bool comes
        /// back as the call's result.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x60030044)]
        bool RunningInIDE();
        /// <summary>
        /// Read-only: only a getter is declared, so assigning from C# fails to compile even if the
        /// COM object would accept a put. The same holds for every property below that declares
        /// only get.
        /// </summary>
        [DispId(0x68030043)]
        string ReportSQLLogin { [return: MarshalAs(UnmanagedType.BStr)] [DispId(0x68030043), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; }
        [DispId(0x68030042)]
        string ReportSQLPassword { [return: MarshalAs(UnmanagedType.BStr)] [DispId(0x68030042), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; }
        [DispId(0x68030041)]
        bool Connected { [DispId(0x68030041), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; }
        /// <summary>
        /// A property that takes an argument can't be a C# property unless it is the indexer, so it
        /// appears as a SpecialName get_/set_ pair that shares one DispId. Read it as
        /// get_TransactionIsolationLevel(handle), where the enum is marshalled as its underlying
        /// integer.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x68030040), SpecialName]
        Transaction_Isolation_Levels get_TransactionIsolationLevel([In] short ConnectionHandle);
        /// <summary>
        /// The new value goes last and by reference with In and Out, so the callee may write back
        /// into the caller's variable. For example, var lvl = someLevel;
        /// set_TransactionIsolationLevel(2, ref lvl) lets lvl change after the call.
        /// </summary>
        [SpecialName, DispId(0x68030040), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        void set_TransactionIsolationLevel([In] short ConnectionHandle, [In, Out] ref Transaction_Isolation_Levels p1);
        /// <summary>
        /// This property takes no argument but is still split into methods. Its setter takes the
        /// value by reference, which a C# set accessor can't do.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), SpecialName, DispId(0x6803003F)]
        bool get_UpgradeProcess();
        /// <summary>
        /// C# lets calls on COM interfaces omit ref, so set_UpgradeProcess(true) compiles. The
        /// compiler then passes a temporary, and anything the callee writes back is lost.
        /// </summary>
        [SpecialName, MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x6803003F)]
        void set_UpgradeProcess([In, Out] ref bool p0);
        [DispId(0x6803003E)]
        bool ASP { [DispId(0x6803003E), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; }
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x6803003D), SpecialName]
        bool get_NoW3SVCCheck();
        [DispId(0x6803003D), SpecialName, MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        void set_NoW3SVCCheck([In, Out] ref bool p0);
        [DispId(0x6803003C)]
        bool Rental { [DispId(0x6803003C), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; }
        [DispId(0x6803003B)]
        bool UseExpiryDate { [DispId(0x6803003B), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; }
        /// <summary>
        /// DateTime crosses the boundary as a COM DATE and is converted with the same rules as
        /// DateTime.FromOADate. A value the DATE type can't hold can't be returned here.
        /// </summary>
        [DispId(0x6803003A)]
        DateTime ExpiryDate { [DispId(0x6803003A), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; }
        [DispId(0x68030039)]
        bool ValidRegistration { [DispId(0x68030039), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; }
        /// <summary>
        /// IndexerName exposes this indexer as the COM property AutoBindingInfo. In C# it reads as
        /// db[stmt]: for example, db[3] calls AutoBindingInfo with StatementIndex 3 and wraps the
        /// returned interface pointer as clsColumnDef. Only a getter exists.
        /// </summary>
        [IndexerName("AutoBindingInfo"), DispId(0x68030038)]
        clsColumnDef this[[In] short StatementIndex] { [return: MarshalAs(UnmanagedType.Interface)] [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x68030038)] get; }
        /// <summary>
        /// Follows the same method-pair pattern as UpgradeProcess, because the setter takes its
        /// value by reference.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x68030037), SpecialName]
        bool get_AllowAsync();
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), SpecialName, DispId(0x68030037)]
        void set_AllowAsync([In, Out] ref bool p0);
        /// <summary>
        /// CommitModes is marshalled as its underlying integer, so a value the enum doesn't name
        /// still arrives as a CommitModes cast of that number.
        /// </summary>
        [DispId(0x68030036)]
        CommitModes ClientWriteCommitMode { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x68030036)] get; }
        [DispId(0x68030035)]
        short ClientWriteCommitModewHwnd { [DispId(0x68030035), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; }
        /// <summary>
        /// BrarerixVerMajor, BrarerixVerMinor and BrarerixVerRelease are three read-only shorts.
        /// The CheckBrarerixVersion calls further down also take Major, Minor and Release as
        /// shorts.
        /// </summary>
        [DispId(0x68030034)]
        short BrarerixVerMajor { [DispId(0x68030034), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; }
        [DispId(0x68030033)]
        short BrarerixVerMinor { [DispId(0x68030033), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; }
        [DispId(0x68030032)]
        short BrarerixVerRelease { [DispId(0x68030032), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; }
        [DispId(0x68030031)]
        DateTime RegistrationExpiryDate { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x68030031)] get; }
        /// <summary>
        /// This window handle is typed int, while the other handle parameters in this interface are
        /// short. Keep each call's declared width.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), SpecialName, DispId(0x68030030)]
        int get_MDIParentHwnd();
        [SpecialName, MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x68030030)]
        void set_MDIParentHwnd([In, Out] ref int p0);
        [DispId(0x6803002F)]
        string DecimalType { [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x6803002F)] get; }
        [DispId(0x6803002E)]
        short ClientAccessLicenses { [DispId(0x6803002E), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; }
        /// <summary>
        /// Another by-reference setter exposed as a get_/set_ pair, like UpgradeProcess.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x6803002D), SpecialName]
        bool get_CheckForActiveConnections();
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), SpecialName, DispId(0x6803002D)]
        void set_CheckForActiveConnections([In, Out] ref bool p0);
        /// <summary>
        /// Struct marshals as a VARIANT, so the returned object may hold a DateTime, null for
        /// VT_EMPTY, DBNull.Value for VT_NULL, or another type. Test it before casting.
        /// </summary>
        [return: MarshalAs(UnmanagedType.Struct)]
        [SpecialName, DispId(0x6803002C), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        object get_SysDate();
        /// <summary>
        /// The VARIANT goes by reference, so the callee can replace the caller's object; passing
        /// null sends VT_EMPTY.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x6803002C), SpecialName]
        void set_SysDate([In, Out, MarshalAs(UnmanagedType.Struct)] ref object p0);
        /// <summary>
        /// RecID has no setter. SetRecID, declared next, is a separate method with its own DispId,
        /// so from here a new value is given through a call rather than a property put.
        /// </summary>
        [DispId(0x6803002B)]
        string RecID { [return: MarshalAs(UnmanagedType.BStr)] [DispId(0x6803002B), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; }
        [DispId(0x60030046), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        void SetRecID([MarshalAs(UnmanagedType.BStr), In] string NewRecID);
        /// <summary>
        /// This is the first of four read-write BSTR login properties. A null C# string is sent as
        /// a null BSTR pointer, and an empty string is sent as a zero-length BSTR.
        /// </summary>
        [DispId(0x6803002A)]
        string BrarerixLoginID
        {
            [return: MarshalAs(UnmanagedType.BStr)]
            [DispId(0x6803002A), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
            get;
            [DispId(0x6803002A), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
            [param: In, MarshalAs(UnmanagedType.BStr)]
            set; }

        [DispId(0x68030029)]
        string BrarerixLoginUserID
        {
            [return: MarshalAs(UnmanagedType.BStr)]
            [DispId(0x68030029), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
            get;
            [DispId(0x68030029), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
            [param: In, MarshalAs(UnmanagedType.BStr)]
            set; }

        [DispId(0x68030028)]
        string BrarerixLoginUserName
        {
            [return: MarshalAs(UnmanagedType.BStr)]
            [DispId(0x68030028), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
            get;
            [DispId(0x68030028), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
            [param: In, MarshalAs(UnmanagedType.BStr)]
            set; }

        [DispId(0x68030027)]
        string BrarerixLoginUserPassword
        {
            [return: MarshalAs(UnmanagedType.BStr)]
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x68030027)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x68030027)]
            [param: In, MarshalAs(UnmanagedType.BStr)]
            set; }

        /// <summary>
        /// Read-write BSTR, with the same marshaling as the login properties above.
        /// </summary>
        [DispId(0x68030026)]
        string IniFile
        {
            [return: MarshalAs(UnmanagedType.BStr)]
            [DispId(0x68030026), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
            get;
            [DispId(0x68030026), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
            [param: In, MarshalAs(UnmanagedType.BStr)]
            set; }

        /// <summary>
        /// WarningMessage, ErrorMessage and ErrorModule are read-only strings. Nothing in this
        /// declaration says which calls set them.
        /// </summary>
        [DispId(0x68030025)]
        string WarningMessage { [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x68030025)] get; }
        [DispId(0x68030024)]
        string ErrorMessage { [return: MarshalAs(UnmanagedType.BStr)] [DispId(0x68030024), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; }
        [DispId(0x68030023)]
        string ErrorModule { [return: MarshalAs(UnmanagedType.BStr)] [DispId(0x68030023), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; }
        /// <summary>
        /// A parameterized getter whose argument is passed by reference with In and Out, so the
        /// callee may change the caller's StatementNo. Pass a copy if the original must stay fixed.
        /// </summary>
        [DispId(0x68030022), SpecialName, MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        short get_StatementConnectionNo([In, Out] ref short StatementNo);
        /// <summary>
        /// Same by-reference index as get_StatementConnectionNo, with a bool result.
        /// </summary>
        [SpecialName, DispId(0x68030021), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        bool get_StatementAsync([In, Out] ref short StatementNo);
        /// <summary>
        /// This starts eight boolean flags, ending with UseConnectionWriteData. Each is a get_/set_
        /// pair with a by-reference setter, so each follows the omit-ref rule described for
        /// set_UpgradeProcess.
        /// </summary>
        [SpecialName, DispId(0x68030020), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        bool get_UseConnectionScrollCursor();
        [SpecialName, DispId(0x68030020), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        void set_UseConnectionScrollCursor([In, Out] ref bool p0);
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), SpecialName, DispId(0x6803001F)]
        bool get_UseConnectionReadData1();
        [SpecialName, MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x6803001F)]
        void set_UseConnectionReadData1([In, Out] ref bool p0);
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x6803001E), SpecialName]
        bool get_UseConnectionReadData2();
        [DispId(0x6803001E), SpecialName, MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        void set_UseConnectionReadData2([In, Out] ref bool p0);
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x6803001D), SpecialName]
        bool get_UseConnectionReadData3();
        [DispId(0x6803001D), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), SpecialName]
        void set_UseConnectionReadData3([In, Out] ref bool p0);
        [SpecialName, MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x6803001C)]
        bool get_UseConnectionReadData4();
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), SpecialName, DispId(0x6803001C)]
        void set_UseConnectionReadData4([In, Out] ref bool p0);
        [SpecialName, DispId(0x6803001B), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        bool get_UseConnectionBrarerixRead1();
        [SpecialName, DispId(0x6803001B), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        void set_UseConnectionBrarerixRead1([In, Out] ref bool p0);
        [SpecialName, MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x6803001A)]
        bool get_UseConnectionBrarerixRead2();
        [DispId(0x6803001A), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), SpecialName]
        void set_UseConnectionBrarerixRead2([In, Out] ref bool p0);
        [SpecialName, MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x68030019)]
        bool get_UseConnectionWriteData();
        [SpecialName, DispId(0x68030019), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        void set_UseConnectionWriteData([In, Out] ref bool p0);
        /// <summary>
        /// Read-only BSTR.
        /// </summary>
        [DispId(0x68030018)]
        string FromClauseExt { [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x68030018)] get; }
        /// <summary>
        /// This starts eight read-only shorts, whose names run parallel to the eight flags above.
        /// Nothing in this declaration ties a flag to a value.
        /// </summary>
        [DispId(0x68030017)]
        short ConnectionScrollCursor { [DispId(0x68030017), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; }
        [DispId(0x68030016)]
        short ConnectionRead1 { [DispId(0x68030016), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; }
        [DispId(0x68030015)]
        short ConnectionRead2 { [DispId(0x68030015), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; }
        [DispId(0x68030014)]
        short ConnectionRead3 { [DispId(0x68030014), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; }
        [DispId(0x68030013)]
        short ConnectionRead4 { [DispId(0x68030013), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; }
        [DispId(0x68030012)]
        short ConnectionBrarerixRead1 { [DispId(0x68030012), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; }
        [DispId(0x68030011)]
        short ConnectionBrarerixRead2 { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x68030011)] get; }
        [DispId(0x68030010)]
        short ConnectionWrite { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x68030010)] get; }
        /// <summary>
        /// SQLLoginName and SQLLoginPassword are get-only strings, so a C# caller can't assign them
        /// through this interface.
        /// </summary>
        [DispId(0x6803000F)]
        string SQLLoginName { [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x6803000F)] get; }
        [DispId(0x6803000E)]
        string SQLLoginPassword { [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x6803000E)] get; }
        /// <summary>
        /// DBMS, DataSourceName, ServerName, DatabaseName, DBMSVer, ODBCVer and ADOConnectionString
        /// are all read-only BSTR getters.
        /// </summary>
        [DispId(0x6803000D)]
        string DBMS { [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x6803000D)] get; }
        [DispId(0x6803000C)]
        string DataSourceName { [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x6803000C)] get; }
        [DispId(0x6803000B)]
        string ServerName { [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x6803000B)] get; }
        [DispId(0x6803000A)]
        string DatabaseName { [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x6803000A)] get; }
        [DispId(0x68030009)]
        string DBMSVer { [return: MarshalAs(UnmanagedType.BStr)] [DispId(0x68030009), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; }
        [DispId(0x68030008)]
        string ODBCVer { [return: MarshalAs(UnmanagedType.BStr)] [DispId(0x68030008), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; }
        [DispId(0x68030007)]
        string ADOConnectionString { [return: MarshalAs(UnmanagedType.BStr)] [DispId(0x68030007), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; }
        /// <summary>
        /// Read-write BSTR, unlike the read-only connection strings just above.
        /// </summary>
        [DispId(0x68030006)]
        string ConnectionDetails
        {
            [return: MarshalAs(UnmanagedType.BStr)]
            [DispId(0x68030006), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x68030006)]
            [param: In, MarshalAs(UnmanagedType.BStr)]
            set; }

        /// <summary>
        /// Write-only: only a setter is declared, so through this interface the value can be
        /// written but never read back. The by-reference value follows the same omit-ref rule as
        /// the other setters.
        /// </summary>
        [SpecialName, DispId(0x68030005), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        void set_CancelOperation([In, Out] ref bool p0);
        /// <summary>
        /// Write-only, like set_CancelOperation.
        /// </summary>
        [SpecialName, DispId(0x68030004), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        void set_ConnectionDriverComplete([In, Out] ref bool p0);
        /// <summary>
        /// CurrentPhysicalWarehouseID and CurrentLogicalWarehouseID are read-write BSTRs, while
        /// CurrentWarehouseDesc below has only a getter.
        /// </summary>
        [DispId(0x68030003)]
        string CurrentPhysicalWarehouseID
        {
            [return: MarshalAs(UnmanagedType.BStr)]
            [DispId(0x68030003), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
            get;
            [DispId(0x68030003), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
            [param: In, MarshalAs(UnmanagedType.BStr)]
            set; }

        [DispId(0x68030002)]
        string CurrentLogicalWarehouseID
        {
            [return: MarshalAs(UnmanagedType.BStr)]
            [DispId(0x68030002), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x68030002)]
            [param: In, MarshalAs(UnmanagedType.BStr)]
            set; }

        [DispId(0x68030001)]
        string CurrentWarehouseDesc { [return: MarshalAs(UnmanagedType.BStr)] [DispId(0x68030001), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; }
        /// <summary>
        /// Starting is passed by reference, so the caller's variable may hold a different value
        /// after the call.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x60030047)]
        void SetMouse([In, Out] ref bool Starting);
        /// <summary>
        /// Both indexes are shorts, and the column name comes back as a BSTR converted to a managed
        /// string.
        /// </summary>
        [return: MarshalAs(UnmanagedType.BStr)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x60030048)]
        string ColumnName([In] short StatementNo, [In] short ColumnNo);
        /// <summary>
        /// Read-only bool, declared after the methods above; its slot position still counts toward
        /// the vtable order.
        /// </summary>
        [DispId(0x68030000)]
        bool InfoWithSuccess { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x68030000)] get; }

        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x6003004C)]
        void BreakConnections();
        /// <summary>
        /// Takes a 32-bit window handle and reports success as a bool.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x6003004D)]
        bool MakeConnections([In] int ParentWindowHandle);
        /// <summary>
        /// The optional parameters carry DefaultParameterValue, so C# callers may leave them out.
        /// For example, StatementOpen(1) sends UseCursors false, CursorName "", MaxRows 0 and Async
        /// false. Later arguments can be given by name to skip earlier ones.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x6003004F)]
        short StatementOpen([In] short ODBCConnectNo, [Optional, DefaultParameterValue(false), In] bool UseCursors, [Optional, DefaultParameterValue(""), In, MarshalAs(UnmanagedType.BStr)] string CursorName, [In, Optional, DefaultParameterValue(0)] int MaxRows, [In, Optional, DefaultParameterValue(false)] bool Async);
        /// <summary>
        /// StatementClose and StatementRenew take the index as a short, the same type that
        /// StatementOpen returns.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x60030050)]
        void StatementClose([In] short Index);
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x60030051)]
        void StatementRenew([In] short Index);
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x60030052)]
        int GetPKJustGenerated([In] short WriteHandle);
        /// <summary>
        /// StatementNo goes by reference, so it may change. VBA.VbVarType is marshalled as its
        /// integer value.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x60030055)]
        void BindMem([In, Out] ref short StatementNo, [In] short ColNo, [In] VBA.VbVarType varType);
        /// <summary>
        /// ExecuteSQL, ExecuteSelect, ExecuteCursorSelect and Prepare each take a short Index and
        /// the SQL text as a BSTR, and return a bool. Leaving out AutoBind on ExecuteSelect sends
        /// false.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x60030057)]
        bool ExecuteSQL([In] short Index, [In, MarshalAs(UnmanagedType.BStr)] string SQLStmt);
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x6003005A)]
        bool ExecuteSelect([In] short Index, [In, MarshalAs(UnmanagedType.BStr)] string SQLStmt, [Optional, DefaultParameterValue(false), In] bool AutoBind);
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x6003005B)]
        bool ExecuteCursorSelect([In] short Index, [In, MarshalAs(UnmanagedType.BStr)] string SQLStmt);
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x6003005C)]
        bool Prepare([In] short Index, [In, MarshalAs(UnmanagedType.BStr)] string SQLStmt);
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x6003005D)]
        bool FetchRow([In] short Index);
        /// <summary>
        /// FetchType and RowOffset are both In and Out by reference, so the callee can rewrite
        /// them. Pass variables whose new values the caller is ready to read.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x6003005E)]
        short ExtendedFetchRow([In] short Index, [In, Out] ref short FetchType, [In, Out] ref int RowOffset);
        /// <summary>
        /// The VARIANT result may be null, DBNull.Value or any boxed type, depending on what the
        /// COM side returns for that column.
        /// </summary>
        [return: MarshalAs(UnmanagedType.Struct)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x6003005F)]
        object GetData([In] short StatementIndex, [In] short ColNo);
        /// <summary>
        /// Commit and RollBack take no arguments and return nothing. A failure can reach the caller
        /// only as an exception raised from the HRESULT.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x60030061)]
        void Commit();
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x60030062)]
        void RollBack();
        /// <summary>
        /// FormatChar and FormatNumber take and return BSTRs. FormatDate, FormatDateTime,
        /// FormatBoolean and FormatTime below take and return VARIANTs instead.
        /// </summary>
        [return: MarshalAs(UnmanagedType.BStr)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x60030064)]
        string FormatChar([In, MarshalAs(UnmanagedType.BStr)] string WorkStr);
        [return: MarshalAs(UnmanagedType.Struct)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x60030065)]
        object FormatDate([In, MarshalAs(UnmanagedType.Struct)] object MyDate);
        [return: MarshalAs(UnmanagedType.Struct)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x60030066)]
        object FormatDateTime([In, MarshalAs(UnmanagedType.Struct)] object MyDateTime);
        [return: MarshalAs(UnmanagedType.BStr)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x60030067)]
        string FormatNumber([In, MarshalAs(UnmanagedType.BStr)] string WorkStr);
        [return: MarshalAs(UnmanagedType.Struct)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x60030068)]
        object FormatBoolean([In, MarshalAs(UnmanagedType.Struct)] object MyVal);
        [return: MarshalAs(UnmanagedType.Struct)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x60030069)]
        object FormatTime([In, MarshalAs(UnmanagedType.Struct)] object MyTime);
        /// <summary>
        /// Both arguments are VARIANTs. Pass DBNull.Value to send VT_NULL; a C# null sends
        /// VT_EMPTY, which the COM side sees as a different value.
        /// </summary>
        [return: MarshalAs(UnmanagedType.Struct)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x6003006D)]
        object NotNull([In, MarshalAs(UnmanagedType.Struct)] object Arg, [MarshalAs(UnmanagedType.Struct), In] object Default);
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x6003006E)]
        int RowCount([In] short Index);
        /// <summary>
        /// Seed goes in as a BSTR and the result comes back as one.
        /// </summary>
        [return: MarshalAs(UnmanagedType.BStr)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x60030070)]
        string MakeID([MarshalAs(UnmanagedType.BStr), In] string Seed);
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x60030072)]
        void IncRecID();
        /// <summary>
        /// Both handles are shorts here, unlike the int handle taken by MakeConnections.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x60030074)]
        bool IDLogOn([In] short rHwnd, [In] short wHwnd);
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x60030075)]
        void IDLogOff([In] short dataHwnd);
        /// <summary>
        /// A method with its own DispId, separate from the SysDate property pair. It returns a
        /// VARIANT to be type-checked like GetData's.
        /// </summary>
        [return: MarshalAs(UnmanagedType.Struct)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x60030076)]
        object SysDateTime();
        /// <summary>
        /// The last two parameters are Optional and by reference with In and Out. Besides the bool
        /// result they are the call's only outputs, so pass variables to read what the callee
        /// writes.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x60030077)]
        bool DoLogOn([In, MarshalAs(UnmanagedType.BStr)] string Name, [MarshalAs(UnmanagedType.BStr), In] string Password, [Out, Optional, In] ref bool rtnMustChangePassword, [Optional, Out, In] ref DateTime rtnPasswordLastChangedDateTime);
        /// <summary>
        /// MyForm is marshalled as an IDispatch pointer by reference. The object passed must expose
        /// IDispatch, and the callee may replace the reference.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x6003007A)]
        void GetFilterAndSortOrder([In] short Section, [Out, MarshalAs(UnmanagedType.IDispatch), In] ref object MyForm);
        /// <summary>
        /// Returns a VARIANT, not a bool like the neighbouring settings calls.
        /// </summary>
        [return: MarshalAs(UnmanagedType.Struct)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x6003007B)]
        object SaveFilerAndSortUser([In] short Section, [MarshalAs(UnmanagedType.BStr), In] string FilterDescription, [In] short SortOrder);
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x6003007C)]
        DateTime GetServerDate();
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x6003007D)]
        bool ReadUserSettings();
        /// <summary>
        /// Contents is a VARIANT passed by reference, so whatever the callee writes there replaces
        /// the caller's object. The bool is returned separately.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x6003007E)]
        bool ReadUserSetting([In, MarshalAs(UnmanagedType.BStr)] string UserID, [In, MarshalAs(UnmanagedType.BStr)] string Section, [MarshalAs(UnmanagedType.BStr), In] string IDKey, [In, Out, MarshalAs(UnmanagedType.Struct)] ref object Contents);
        /// <summary>
        /// WriteHandle is by value here and sends -1 when left out. In SaveSysData the same name is
        /// passed by reference.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x6003007F)]
        bool SaveUserSetting([In, MarshalAs(UnmanagedType.BStr)] string UserID, [MarshalAs(UnmanagedType.BStr), In] string Section, [MarshalAs(UnmanagedType.BStr), In] string IDKey, [MarshalAs(UnmanagedType.Struct), In] object Contents, [Optional, In, DefaultParameterValue((short) -1)] short WriteHandle);
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x60030080)]
        bool ReadSystemSettings();
        /// <summary>
        /// Default is an optional VARIANT with a declared default, so ReadSysData(section, key) is
        /// a valid call.
        /// </summary>
        [return: MarshalAs(UnmanagedType.Struct)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x60030081)]
        object ReadSysData([MarshalAs(UnmanagedType.BStr), In] string Section, [In, MarshalAs(UnmanagedType.BStr)] string IDKey, [MarshalAs(UnmanagedType.Struct), In, DefaultParameterValue(""), Optional] object Default);

        /// <summary>
        /// DisplayOrder sends -255.0 when left out. WriteHandle is by reference, so leaving it out
        /// makes C# pass a temporary holding -1 and drop any value written back; pass a variable to
        /// see it.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x60030082)]
        bool SaveSysData([MarshalAs(UnmanagedType.BStr), In] string Section, [MarshalAs(UnmanagedType.BStr), In] string IDKey, [In, MarshalAs(UnmanagedType.Struct)] object Contents, [DefaultParameterValue(""), In, Optional, MarshalAs(UnmanagedType.BStr)] string Description, [DefaultParameterValue(-255.0), In, Optional] double DisplayOrder, [DefaultParameterValue((short) -1), In, Out, Optional] ref short WriteHandle);
        /// <summary>
        /// ToMoney and ToInventoryMoney take a double and return a BSTR.
        /// </summary>
        [return: MarshalAs(UnmanagedType.BStr)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x60030083)]
        string ToMoney([In] double Value);
        [return: MarshalAs(UnmanagedType.BStr)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x60030084)]
        string ToInventoryMoney([In] double Value);
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x60030085)]
        short CountActiveUsers();
        /// <summary>
        /// CalCount and lErrorString are both by reference, so the counts and text come back
        /// through the caller's variables alongside the bool.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x60030086)]
        bool CountUsedCals([In, Out] ref short CalCount, [Out, In, MarshalAs(UnmanagedType.BStr)] ref string lErrorString);
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x60030089)]
        bool DumpDatabaseLog([In] short Hwnd);
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x6003008A)]
        bool CheckBrarerixVersion([In] short Major, [In] short Minor);
        /// <summary>
        /// Release is optional and defaults to 0. For example, CheckBrarerixVersionFull(5, 2) sends
        /// Major 5, Minor 2 and Release 0.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x6003008B)]
        bool CheckBrarerixVersionFull([In] short Major, [In] short Minor, [In, Optional, DefaultParameterValue((short) 0)] short Release);
        /// <summary>
        /// TypeLibFunc FHidden only hides this method from browsers; C# callers can still invoke
        /// it.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), TypeLibFunc(TypeLibFuncFlags.FHidden), DispId(0x6003008C)]
        void DisableCheckBrarerixVersion();
        /// <summary>
        /// ClientWriteCommitOpen returns a bool. ClientWriteCommitClose, ClientWriteCommitCommit
        /// and ClientWriteCommitRollBack below return nothing.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x6003008D)]
        bool ClientWriteCommitOpen();
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x6003008E)]
        void ClientWriteCommitClose();
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x6003008F)]
        void ClientWriteCommitCommit();
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x60030090)]
        void ClientWriteCommitRollBack();
        /// <summary>
        /// Distance and MaxLen are by reference and may be changed by the callee. The VARIANT
        /// result needs a type check before use.
        /// </summary>
        [return: MarshalAs(UnmanagedType.Struct)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x60030091)]
        object AsciiInc([In, MarshalAs(UnmanagedType.BStr)] string Seed, [In, Out] ref short Distance, [In, Out] ref short MaxLen);
        [return: MarshalAs(UnmanagedType.BStr)]
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x60030092)]
        string NewGUID();

        /// <summary>
        /// PhysicalFileName, FullPhysicalFileName, FileDescription and FileInDB are VARIANTs passed
        /// by reference, so the callee can fill all four. OverrideDestinationFileName and
        /// GetFileBinary are optional, and GetFileBinary defaults to true.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x60030093)]
        bool GetFileToFileSystem([MarshalAs(UnmanagedType.BStr), In] string SY_FileID, [MarshalAs(UnmanagedType.Struct), In, Out] ref object PhysicalFileName, [MarshalAs(UnmanagedType.Struct), In, Out] ref object FullPhysicalFileName, [Out, MarshalAs(UnmanagedType.Struct), In] ref object FileDescription, [Out, In, MarshalAs(UnmanagedType.Struct)] ref object FileInDB, [DefaultParameterValue(""), In, Optional, MarshalAs(UnmanagedType.BStr)] string OverrideDestinationFileName, [In, Optional, DefaultParameterValue(true)] bool GetFileBinary);

        /// <summary>
        /// SY_FileID is a by-reference VARIANT, so the callee can hand an identifier back through
        /// it. PutFileBinary defaults to true.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x60030094)]
        bool PutFileFromFileSystem([MarshalAs(UnmanagedType.BStr), In] string PhysicalFileName, [MarshalAs(UnmanagedType.BStr), In] string FullPhysicalFileName, [In, MarshalAs(UnmanagedType.BStr)] string FileDescription, [In] bool FileInDB, [MarshalAs(UnmanagedType.Struct), In, Out] ref object SY_FileID, [Optional, In, DefaultParameterValue(true)] bool PutFileBinary);
        /// <summary>
        /// The byte data travels as a by-reference System.Array, so the callee can replace the
        /// caller's array with a new one.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x60030095)]
        bool LoadFileBinary([MarshalAs(UnmanagedType.BStr), In] string FullPhysicalFileName, [Out, In] ref System.Array FileByteArray);
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x60030096)]
        bool GetFileToByteArray([MarshalAs(UnmanagedType.BStr), In] string FileID, [In, Out] ref System.Array FileByteArray);
        /// <summary>
        /// FileByteArray is passed by reference even here, where the data goes into the call, so
        /// the caller's variable may not hold the same array afterwards.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x60030097)]
        bool PutFileFromByteArray([MarshalAs(UnmanagedType.BStr), In] string PhysicalFileName, [In, MarshalAs(UnmanagedType.BStr)] string FullPhysicalFileName, [MarshalAs(UnmanagedType.BStr), In] string FileDescription, [In] bool FileInDB, [MarshalAs(UnmanagedType.Struct), In, Out] ref object SY_FileID, [Out, In] ref System.Array FileByteArray);
        /// <summary>
        /// Read-only bool with the last DispId in this interface. Any new member must go after it
        /// to keep every earlier slot in place.
        /// </summary>
        [DispId(0x68030098)]
        bool TransactionsStarted { [DispId(0x68030098), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; }
    }
}
