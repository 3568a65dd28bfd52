namespace BralaZo {
    
    
    /// <summary>
    /// TypeLibTypeFlags.FHidden makes browsers that honour the type library hide this interface.
    /// The interface itself is implemented outside .NET.
    /// </summary>
    [System.Runtime.InteropServices.TypeLibTypeAttribute(System.Runtime.InteropServices.TypeLibTypeFlags.FHidden)]
    [System.Runtime.InteropServices.ComImportAttribute()]
    [System.Runtime.InteropServices.GuidAttribute("68726AD4-15A1-46D1-B026-3BF6BD2B3038")]
    public interface clsPorder___v1 {
        
        /// <summary>
        /// Read-write property typed as an EvreVel.StdFunctions COM interface.
        /// MethodCodeType.Runtime with InternalCall means neither accessor has a managed body; the
        /// runtime dispatches both through the interface's vtable. The getter and setter share
        /// DispId 1073938432, which is how IDispatch tells a property get from a put by its invoke
        /// flags rather than by a separate id. Moving, adding or removing a member above this one
        /// shifts every later vtable slot.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1073938432)]
        EvreVel.StdFunctions JournalSet {
            // The returned interface pointer is wrapped in a runtime callable wrapper; a null
            // pointer from the COM object comes back as null, so check before calling into it.
            [System.Runtime.InteropServices.DispIdAttribute(1073938432)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
            // The value goes In only: the interface reference is handed to the COM object and the
            // caller's own variable is never written back.
            [System.Runtime.InteropServices.DispIdAttribute(1073938432)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            [param: System.Runtime.InteropServices.In()]
            [param: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
            set;
        }
        
        /// <summary>
        /// Read-write property holding a BralaZo.clsReOrderMethods COM object under DispId
        /// 1073938433. Early-bound C# calls reach it by vtable slot, not by name, so its position
        /// in the interface matters more than its spelling; keep the name exactly as it stands
        /// because C# member lookup is case-sensitive.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1073938433)]
        BralaZo.clsReOrderMethods m_oReOrderMethods {
            [System.Runtime.InteropServices.DispIdAttribute(1073938433)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
            [System.Runtime.InteropServices.DispIdAttribute(1073938433)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            [param: System.Runtime.InteropServices.In()]
            [param: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
            set;
        }
        
        /// <summary>
        /// Read-write property of type BrarerixCommonLib.stdFunctions, distinct from the
        /// EvreVel.StdFunctions and BrarerixLib.StdFunctions types used by the JournalSet and JLib
        /// properties despite the similar names; the three are different COM interfaces and cannot
        /// be assigned to one another without a cast that the COM object would have to support.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1073938486)]
        BrarerixCommonLib.stdFunctions CommonLib {
            [System.Runtime.InteropServices.DispIdAttribute(1073938486)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
            [System.Runtime.InteropServices.DispIdAttribute(1073938486)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            [param: System.Runtime.InteropServices.In()]
            [param: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
            set;
        }
        
        /// <summary>
        /// Read-write property typed BrarerixLib.StdFunctions; like the other object-valued setters
        /// it passes the interface In, so assigning null hands a null interface pointer to the COM
        /// object.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1073938487)]
        BrarerixLib.StdFunctions JLib {
            [System.Runtime.InteropServices.DispIdAttribute(1073938487)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
            [System.Runtime.InteropServices.DispIdAttribute(1073938487)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            [param: System.Runtime.InteropServices.In()]
            [param: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
            set;
        }
        
        /// <summary>
        /// Read-write property carrying a ZalnoVik.clsSysProfile COM object; its getter and setter
        /// both marshal as UnmanagedType.Interface, so the object crosses as a pointer and is not
        /// copied.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1073938488)]
        ZalnoVik.clsSysProfile SystemProfile {
            [System.Runtime.InteropServices.DispIdAttribute(1073938488)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
            [System.Runtime.InteropServices.DispIdAttribute(1073938488)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            [param: System.Runtime.InteropServices.In()]
            [param: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
            set;
        }
        
        /// <summary>
        /// Read-write property for a BralaZo.clsEmailLogs COM object. The AddEmailLog method
        /// further down takes its values as separate strings and does not take this object as a
        /// parameter.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1073938525)]
        BralaZo.clsEmailLogs EmailLogs {
            [System.Runtime.InteropServices.DispIdAttribute(1073938525)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
            [System.Runtime.InteropServices.DispIdAttribute(1073938525)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            [param: System.Runtime.InteropServices.In()]
            [param: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
            set;
        }
        
        /// <summary>
        /// Read-write property holding a VBA.Collection. A VBA Collection stores its items as
        /// VARIANTs, so anything read back out of it arrives as object and needs a cast or
        /// conversion in C#; indexing it follows the collection's own rules, not .NET list
        /// indexing.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1073938530)]
        VBA.Collection WorkflowStepCollection {
            [System.Runtime.InteropServices.DispIdAttribute(1073938530)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
            // The setter passes the collection pointer In; after assignment the caller and the COM
            // object both hold references to the same collection object.
            [System.Runtime.InteropServices.DispIdAttribute(1073938530)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            [param: System.Runtime.InteropServices.In()]
            [param: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
            set;
        }
        
        /// <summary>
        /// Read-only BSTR property: with no setter declared, C# code cannot assign it. A null BSTR
        /// from the COM side arrives as null rather than as an empty string, so use
        /// string.IsNullOrEmpty when testing it.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027155)]
        string ErrorModule {
            [System.Runtime.InteropServices.DispIdAttribute(1745027155)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
        }
        
        /// <summary>
        /// Read-only bool marshaled from VARIANT_BOOL: the COM value 0 becomes false and any
        /// nonzero value, the usual VARIANT_TRUE being -1, becomes true.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027154)]
        bool Reading {
            [System.Runtime.InteropServices.DispIdAttribute(1745027154)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
        }
        
        /// <summary>
        /// Read-only enum property marshaled as the enum's underlying integer. If the COM object
        /// returns a number that no BralaZo.PurchaseOrderCommitTypes member names, it still arrives
        /// as an unnamed enum value, so a switch over it needs a default branch.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027153)]
        BralaZo.PurchaseOrderCommitTypes POCommitType {
            [System.Runtime.InteropServices.DispIdAttribute(1745027153)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
        }
        
        /// <summary>
        /// Read-only reference to a BralaZo.clsNotes COM object. Only a getter is declared, so
        /// callers can use the object it returns but cannot replace it through this interface;
        /// ReadNotes and AddNote further down are separate methods of their own.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027152)]
        BralaZo.clsNotes Notes {
            [System.Runtime.InteropServices.DispIdAttribute(1745027152)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
        }
        
        /// <summary>
        /// Read-only BralaZo.clsTodos object. The runtime keeps one wrapper per COM identity, so
        /// repeated reads that return the same underlying object yield the same managed reference.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027151)]
        BralaZo.clsTodos Todos {
            [System.Runtime.InteropServices.DispIdAttribute(1745027151)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
        }
        
        /// <summary>
        /// Read-only BralaZo.clsNoteTypes object returned as an interface pointer; a null pointer
        /// arrives as null.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027150)]
        BralaZo.clsNoteTypes NoteTypes {
            [System.Runtime.InteropServices.DispIdAttribute(1745027150)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
        }
        
        /// <summary>
        /// Read-only BralaZo.clsDocuments COM object; no setter exists, so assigning Documents in
        /// C# does not compile.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027149)]
        BralaZo.clsDocuments Documents {
            [System.Runtime.InteropServices.DispIdAttribute(1745027149)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
        }
        
        /// <summary>
        /// Read-only reference to a BralaZo.clsDocumentTypes COM object, marshaled as
        /// UnmanagedType.Interface like the other object-valued getters.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027148)]
        BralaZo.clsDocumentTypes DocumentTypes {
            [System.Runtime.InteropServices.DispIdAttribute(1745027148)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
        }
        
        /// <summary>
        /// Read-only BralaZo.clsSystemSettings object. ReadSystemSettings further down is a
        /// separate method with its own return code; this getter itself reports nothing beyond the
        /// reference, and a failing HRESULT from it surfaces as an exception.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027147)]
        BralaZo.clsSystemSettings SystemSettings {
            [System.Runtime.InteropServices.DispIdAttribute(1745027147)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
        }
        
        /// <summary>
        /// Read-only BralaZo.clsCustomSettings object returned through the interface's vtable slot
        /// for DispId 1745027146.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027146)]
        BralaZo.clsCustomSettings CustomSettings {
            [System.Runtime.InteropServices.DispIdAttribute(1745027146)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
        }
        
        /// <summary>
        /// Read-only BralaZo.clsShippingAddress object. ReadShippingAddress further down returns
        /// its own BralaZo.enumBralaZoReturnCodes value, whereas this getter returns only the
        /// reference.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027145)]
        BralaZo.clsShippingAddress ShippingAddress {
            [System.Runtime.InteropServices.DispIdAttribute(1745027145)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
        }
        
        [System.Runtime.InteropServices.DispIdAttribute(1745027144)]
        BralaZo.TodoFilters TodoFilter {
            [System.Runtime.InteropServices.DispIdAttribute(1745027144)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
            [System.Runtime.InteropServices.DispIdAttribute(1745027144)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            [param: System.Runtime.InteropServices.In()]
            set;
        }
        
        /// <summary>
        /// Read-write string property. The setter sends a BSTR built from the managed string;
        /// assigning null sends a null BSTR, not an empty one.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027143)]
        string Reference {
            [System.Runtime.InteropServices.DispIdAttribute(1745027143)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
            [System.Runtime.InteropServices.DispIdAttribute(1745027143)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            [param: System.Runtime.InteropServices.In()]
            [param: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            set;
        }
        
        /// <summary>
        /// Read-write workflow id string. GetNextWorkflowStep and GetPreviousWorkflowStep each take
        /// a WorkFlowID argument as well, so callers of those methods supply the id explicitly in
        /// the call.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027142)]
        string WorkFlowID {
            [System.Runtime.InteropServices.DispIdAttribute(1745027142)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
            [System.Runtime.InteropServices.DispIdAttribute(1745027142)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            [param: System.Runtime.InteropServices.In()]
            [param: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            set;
        }
        
        /// <summary>
        /// Read-only BSTR. ReadWorkflow further down returns a name through its own by-ref
        /// CandidateName parameter; that parameter and this property are separate members.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027141)]
        string WorkflowName {
            [System.Runtime.InteropServices.DispIdAttribute(1745027141)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
        }
        
        /// <summary>
        /// Read-only BSTR property under DispId 1745027140; no setter, so it can only be read from
        /// C#.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027140)]
        string WorkflowDescription {
            [System.Runtime.InteropServices.DispIdAttribute(1745027140)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
        }
        
        /// <summary>
        /// Read-write bool. The setter passes the value In as a VARIANT_BOOL, so true is sent as -1
        /// and false as 0.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027139)]
        bool AllowOrderUnitsOverride {
            [System.Runtime.InteropServices.DispIdAttribute(1745027139)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
            [System.Runtime.InteropServices.DispIdAttribute(1745027139)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            [param: System.Runtime.InteropServices.In()]
            set;
        }
        
        /// <summary>
        /// Both key parameters are object marshaled as VARIANT (UnmanagedType.Struct), so a string,
        /// a number or null can be passed; null goes across as an empty VARIANT. The ref object[]
        /// has no MarshalAs, so on a COM interface it travels by default as a SAFEARRAY of VARIANT,
        /// and being In and Out the callee may fill or replace it, after which the caller's
        /// variable points at the returned array. A failing HRESULT throws instead of returning
        /// false, so false and an exception are separate outcomes.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1610809428)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        bool RunReOrderStoredProc([System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)] object iStoredProcKey, [System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)] object sLineKey, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] ref object[] arg);
        
        /// <summary>
        /// Read-only bool. ReadInventoryItem further down passes back a PhysicalItem flag of its
        /// own by reference, distinct from this property.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027137)]
        bool AllowNonPhysicalItems {
            [System.Runtime.InteropServices.DispIdAttribute(1745027137)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
        }
        
        /// <summary>
        /// Read-only BralaZo.clsSalesOrderLines object, a different COM type from the
        /// BralaZo.clsPorderLines returned by OrderLines.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027136)]
        BralaZo.clsSalesOrderLines SalesOrderLines {
            [System.Runtime.InteropServices.DispIdAttribute(1745027136)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
        }
        
        /// <summary>
        /// Read-write BSTR. Passing null through the setter sends a null BSTR; reading returns
        /// whatever string the COM object currently reports.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027135)]
        string CentralWarehouseID {
            [System.Runtime.InteropServices.DispIdAttribute(1745027135)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
            [System.Runtime.InteropServices.DispIdAttribute(1745027135)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            [param: System.Runtime.InteropServices.In()]
            [param: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            set;
        }
        
        /// <summary>
        /// Read-write bool under DispId 1745027134. Setting it from C# sends the flag to the COM
        /// object; nothing in this interface ties it to other members, so any effect is the
        /// object's own.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027134)]
        bool ChangeFlag {
            [System.Runtime.InteropServices.DispIdAttribute(1745027134)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
            [System.Runtime.InteropServices.DispIdAttribute(1745027134)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            [param: System.Runtime.InteropServices.In()]
            set;
        }
        
        /// <summary>
        /// Read-write VARIANT_BOOL property; the getter and setter share DispId 1745027133.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027133)]
        bool UseInTransit {
            [System.Runtime.InteropServices.DispIdAttribute(1745027133)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
            [System.Runtime.InteropServices.DispIdAttribute(1745027133)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            [param: System.Runtime.InteropServices.In()]
            set;
        }
        
        /// <summary>
        /// Read-write BSTR. ReadDefaultInTransitWarehouse further down passes back an InTransitID
        /// by reference; a caller that wants that value held here has to assign it to this property
        /// itself.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027132)]
        string InTransitWarehouseID {
            [System.Runtime.InteropServices.DispIdAttribute(1745027132)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
            [System.Runtime.InteropServices.DispIdAttribute(1745027132)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            [param: System.Runtime.InteropServices.In()]
            [param: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            set;
        }
        
        /// <summary>
        /// Read-only BSTR with no setter; it is read back from the COM object.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027131)]
        string InTransitWarehouseName {
            [System.Runtime.InteropServices.DispIdAttribute(1745027131)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
        }
        
        /// <summary>
        /// Read-write double, an IEEE 754 binary value on both sides. Decimal amounts are not exact
        /// in binary, for example 0.1 + 0.2 gives 0.30000000000000004, so comparisons against this
        /// limit should allow a small tolerance.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027130)]
        double MinPOValue {
            [System.Runtime.InteropServices.DispIdAttribute(1745027130)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
            [System.Runtime.InteropServices.DispIdAttribute(1745027130)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            [param: System.Runtime.InteropServices.In()]
            set;
        }
        
        /// <summary>
        /// Read-write double limit. ReadCreditor passes back CandidateMinPOValue and
        /// CandidateMaxPOValue as doubles of the same type, so those values can be assigned here
        /// directly without conversion.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027129)]
        double MaxPOValue {
            [System.Runtime.InteropServices.DispIdAttribute(1745027129)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
            [System.Runtime.InteropServices.DispIdAttribute(1745027129)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            [param: System.Runtime.InteropServices.In()]
            set;
        }
        
        /// <summary>
        /// Read-write bool under the spelling SupressEvents, which C# callers must use exactly. The
        /// setter passes the value In as VARIANT_BOOL.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027128)]
        bool SupressEvents {
            [System.Runtime.InteropServices.DispIdAttribute(1745027128)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
            [System.Runtime.InteropServices.DispIdAttribute(1745027128)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            [param: System.Runtime.InteropServices.In()]
            set;
        }
        
        /// <summary>
        /// Read-write VARIANT_BOOL property sharing DispId 1745027127 between its get and put.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027127)]
        bool GLOverride {
            [System.Runtime.InteropServices.DispIdAttribute(1745027127)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
            [System.Runtime.InteropServices.DispIdAttribute(1745027127)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            [param: System.Runtime.InteropServices.In()]
            set;
        }
        
        /// <summary>
        /// Read-only double. With no setter, C# code cannot assign it.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027126)]
        double TotalFx {
            [System.Runtime.InteropServices.DispIdAttribute(1745027126)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
        }
        
        /// <summary>
        /// Read-only short, a 16-bit integer on both sides. If a caller uses it as the digits
        /// argument of Math.Round(double, int), only 0 to 15 is accepted there, and any other value
        /// throws ArgumentOutOfRangeException.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027125)]
        short MoneyDecimals {
            [System.Runtime.InteropServices.DispIdAttribute(1745027125)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
        }
        
        /// <summary>
        /// Read-only short. ReadCreditor returns a CandidateFXDecimals short by reference, which is
        /// a separate value from this property.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027124)]
        short FXDecimalPlaces {
            [System.Runtime.InteropServices.DispIdAttribute(1745027124)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
        }
        
        /// <summary>
        /// Read-only BSTR. ReadCreditor passes back a CandidateCurrencyID string, and no setter
        /// exists here to receive it.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027123)]
        string CurrencyID {
            [System.Runtime.InteropServices.DispIdAttribute(1745027123)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
        }
        
        /// <summary>
        /// Read-only BSTR. ReadCreditor's CandidateCurrencyDescription is passed as a VARIANT
        /// rather than a BSTR, so turning it into a string for comparison with this property needs
        /// a conversion.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027122)]
        string FxDescription {
            [System.Runtime.InteropServices.DispIdAttribute(1745027122)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
        }
        
        /// <summary>
        /// Read-only VARIANT_BOOL, separate from the Reading property at DispId 1745027154 even
        /// though the names are similar.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027121)]
        bool ReadingRecord {
            [System.Runtime.InteropServices.DispIdAttribute(1745027121)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
        }
        
        /// <summary>
        /// Read-only bool exposed under DispId 1745027120.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027120)]
        bool MultiBackToBack {
            [System.Runtime.InteropServices.DispIdAttribute(1745027120)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
        }
        
        /// <summary>
        /// Read-only short. Its range is -32768 to 32767; C# code indexing with it converts
        /// implicitly to int.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027119)]
        short ScrollStartCol {
            [System.Runtime.InteropServices.DispIdAttribute(1745027119)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
        }
        
        /// <summary>
        /// Read-only BSTR whose text comes from the COM object unchanged; no setter is declared.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027118)]
        string JobCostCodeSQL {
            [System.Runtime.InteropServices.DispIdAttribute(1745027118)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
        }
        
        /// <summary>
        /// Read-only VARIANT_BOOL. UseJobCosting further down is a separate read-only flag.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027117)]
        bool PostJobCostToGL {
            [System.Runtime.InteropServices.DispIdAttribute(1745027117)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
        }
        
        /// <summary>
        /// Read-write BSTR. The setter sends the managed string In, and assigning null sends a null
        /// BSTR.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027116)]
        string FilterString {
            [System.Runtime.InteropServices.DispIdAttribute(1745027116)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
            [System.Runtime.InteropServices.DispIdAttribute(1745027116)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            [param: System.Runtime.InteropServices.In()]
            [param: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            set;
        }
        
        /// <summary>
        /// Read-only bool. The COM object's nonzero VARIANT_BOOL reads as true, and 0 reads as
        /// false.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027115)]
        bool EndOfRecord {
            [System.Runtime.InteropServices.DispIdAttribute(1745027115)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
        }
        
        /// <summary>
        /// Read-write double. The setter accepts any double, including 0, negative numbers and NaN;
        /// this declaration applies no range check, so any check would have to be inside the COM
        /// object.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027114)]
        double FxRate {
            [System.Runtime.InteropServices.DispIdAttribute(1745027114)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
            [System.Runtime.InteropServices.DispIdAttribute(1745027114)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            [param: System.Runtime.InteropServices.In()]
            set;
        }
        
        /// <summary>
        /// Read-write short. A caller holding an int must cast, and an unchecked cast wraps:
        /// (short)40000 becomes -25536, which is what the COM object would then receive.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027113)]
        short MonthIn {
            [System.Runtime.InteropServices.DispIdAttribute(1745027113)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
            [System.Runtime.InteropServices.DispIdAttribute(1745027113)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            [param: System.Runtime.InteropServices.In()]
            set;
        }
        
        /// <summary>
        /// Read-write short under DispId 1745027112. The setter passes it In by value, so the
        /// caller's variable is never written back.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027112)]
        short TaxIndex {
            [System.Runtime.InteropServices.DispIdAttribute(1745027112)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
            [System.Runtime.InteropServices.DispIdAttribute(1745027112)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            [param: System.Runtime.InteropServices.In()]
            set;
        }
        
        /// <summary>
        /// Read-write enum sent and received as its underlying integer; an unnamed value cast from
        /// an integer passes through unchanged.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027111)]
        BralaZo.eumBrarerixPurchseOrderTaxOverRide TaxOverRide {
            [System.Runtime.InteropServices.DispIdAttribute(1745027111)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
            [System.Runtime.InteropServices.DispIdAttribute(1745027111)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            [param: System.Runtime.InteropServices.In()]
            set;
        }
        
        /// <summary>
        /// Takes the line key as an In BSTR and reports the outcome only through its bool. The Add
        /// methods below hand back NewKey as object (VARIANT), so using such a value here needs an
        /// explicit conversion to string in C#.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1610809429)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        bool FindOrderLine([System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string sLineKey);
        
        /// <summary>
        /// Read-only double with no setter; its value is computed or held by the COM object.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027110)]
        double TotalNet {
            [System.Runtime.InteropServices.DispIdAttribute(1745027110)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
        }
        
        /// <summary>
        /// Read-only double. Like TotalNet and TaxTotal it is binary floating point, so sums and
        /// differences among them may differ in the last digits from decimal arithmetic.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027109)]
        double TotalGross {
            [System.Runtime.InteropServices.DispIdAttribute(1745027109)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
        }
        
        /// <summary>
        /// Read-write BSTR; the getter and setter share DispId 1745027108.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027108)]
        string UserName {
            [System.Runtime.InteropServices.DispIdAttribute(1745027108)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
            [System.Runtime.InteropServices.DispIdAttribute(1745027108)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            [param: System.Runtime.InteropServices.In()]
            [param: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            set;
        }
        
        /// <summary>
        /// Read-only BrarerixTaxSystemRates.TaxRate COM object. ReadTaxRate further down has a
        /// by-ref double parameter also named TaxRate, which is unrelated to this property.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027107)]
        BrarerixTaxSystemRates.TaxRate TaxRate {
            [System.Runtime.InteropServices.DispIdAttribute(1745027107)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
        }
        
        /// <summary>
        /// Read-only BralaZo.clsPorderLines object. Line changes in this interface go through
        /// methods taking string keys (FindOrderLine, RemoveLine, ChangeInventoryItem) and the Add
        /// methods.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027106)]
        BralaZo.clsPorderLines OrderLines {
            [System.Runtime.InteropServices.DispIdAttribute(1745027106)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
        }
        
        /// <summary>
        /// Read-only BrarerixTaxSystemRates.TaxRateCollection, the collection type of the same
        /// library that TaxRate comes from.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027105)]
        BrarerixTaxSystemRates.TaxRateCollection GstRates {
            [System.Runtime.InteropServices.DispIdAttribute(1745027105)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
        }
        
        /// <summary>
        /// Read-only BralaZo.clsPackSlips object returned as a COM interface pointer.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027104)]
        BralaZo.clsPackSlips PackSlips {
            [System.Runtime.InteropServices.DispIdAttribute(1745027104)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
        }
        
        /// <summary>
        /// Read-only BSTR spelled WareHouseName with a capital H, unlike get_WarehouseID; C# name
        /// lookup is case-sensitive, so the exact spelling must be used.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027103)]
        string WareHouseName {
            [System.Runtime.InteropServices.DispIdAttribute(1745027103)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
        }
        
        /// <summary>
        /// Read-only bool. GLOverride and PostJobCostToGL are separate members with their own
        /// DispIds.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027102)]
        bool GLActive {
            [System.Runtime.InteropServices.DispIdAttribute(1745027102)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
        }
        
        /// <summary>
        /// Read-only VARIANT_BOOL under DispId 1745027101.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027101)]
        bool ValidateABN {
            [System.Runtime.InteropServices.DispIdAttribute(1745027101)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
        }
        
        /// <summary>
        /// Read-only bool. GstRates and the GST values passed back by ReadInventoryItem are
        /// separate members.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027100)]
        bool UseGST {
            [System.Runtime.InteropServices.DispIdAttribute(1745027100)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
        }
        
        /// <summary>
        /// WarehouseID is exposed as a get_/set_ method pair rather than a C# property because its
        /// put takes the value by reference, which a C# property setter cannot express.
        /// SpecialNameAttribute marks both as accessor methods, and they share DispId 1745027099;
        /// C# code calls them as ordinary methods.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [System.Runtime.CompilerServices.SpecialNameAttribute()]
        [System.Runtime.InteropServices.DispIdAttribute(1745027099)]
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
        string get_WarehouseID();
        
        /// <summary>
        /// Because p0 is ref and In and Out, the caller must pass an assignable variable: string id
        /// = "W1"; order.set_WarehouseID(ref id); the COM object may write a different string back
        /// into id, so re-read the variable after the call if its value matters.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [System.Runtime.CompilerServices.SpecialNameAttribute()]
        [System.Runtime.InteropServices.DispIdAttribute(1745027099)]
        void set_WarehouseID([System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] ref string p0);
        
        /// <summary>
        /// Read-only BSTR. ReadCreditor returns a CandidateName by reference that is not written
        /// into this property by anything in this interface.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027098)]
        string CreditorName {
            [System.Runtime.InteropServices.DispIdAttribute(1745027098)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
        }
        
        /// <summary>
        /// Read-only BSTR. ReadCreditor's CandidateEmailAddress is a separate by-ref string.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027097)]
        string CreditorEmail {
            [System.Runtime.InteropServices.DispIdAttribute(1745027097)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
        }
        
        /// <summary>
        /// Read-only BSTR under DispId 1745027096; no setter is declared.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027096)]
        string OrderTypeInvDetails {
            [System.Runtime.InteropServices.DispIdAttribute(1745027096)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
        }
        
        /// <summary>
        /// Read-write BSTR. The setter sends it In; a null string becomes a null BSTR.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027095)]
        string OrderTypeInvID {
            [System.Runtime.InteropServices.DispIdAttribute(1745027095)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
            [System.Runtime.InteropServices.DispIdAttribute(1745027095)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            [param: System.Runtime.InteropServices.In()]
            [param: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            set;
        }
        
        /// <summary>
        /// Read-only status enum. MoveToWorkflowStep, GetNextWorkflowStep and
        /// GetPreviousWorkflowStep take values of this same enum type, so a value read here can be
        /// passed to them without conversion.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027094)]
        BralaZo.eumBrarerixPurchseOrderStatus OrderStatus {
            [System.Runtime.InteropServices.DispIdAttribute(1745027094)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
        }
        
        /// <summary>
        /// Read-only double. Any rounding to MoneyDecimals is left to the caller, since this getter
        /// returns the raw double.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027093)]
        double TaxTotal {
            [System.Runtime.InteropServices.DispIdAttribute(1745027093)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
        }
        
        /// <summary>
        /// Read-write BSTR under DispId 1745027092.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027092)]
        string OrderedBy {
            [System.Runtime.InteropServices.DispIdAttribute(1745027092)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
            [System.Runtime.InteropServices.DispIdAttribute(1745027092)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            [param: System.Runtime.InteropServices.In()]
            [param: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            set;
        }
        
        /// <summary>
        /// Read-only DateTime marshaled from an OLE DATE. DATE carries no time zone, so the value
        /// arrives with DateTimeKind.Unspecified.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027090)]
        System.DateTime LastSavedDateTime {
            [System.Runtime.InteropServices.DispIdAttribute(1745027090)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
        }
        
        /// <summary>
        /// Database is split into get_ and set_ methods for the same reason as WarehouseID: the put
        /// takes its value by reference. The getter returns a BraviVan.database COM interface, and
        /// null arrives if the object returns a null pointer.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [System.Runtime.CompilerServices.SpecialNameAttribute()]
        [System.Runtime.InteropServices.DispIdAttribute(1745027089)]
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
        BraviVan.database get_Database();
        
        /// <summary>
        /// p0 is ref and In and Out, so a variable must be passed, for example
        /// order.set_Database(ref db); after the call db may refer to whatever interface the COM
        /// object wrote back.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [System.Runtime.CompilerServices.SpecialNameAttribute()]
        [System.Runtime.InteropServices.DispIdAttribute(1745027089)]
        void set_Database([System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)] ref BraviVan.database p0);
        
        /// <summary>
        /// Read-write BSTR; OrderID, which is read-only, is a separate property.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027087)]
        string OrderNo {
            [System.Runtime.InteropServices.DispIdAttribute(1745027087)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
            [System.Runtime.InteropServices.DispIdAttribute(1745027087)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            [param: System.Runtime.InteropServices.In()]
            [param: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            set;
        }
        
        /// <summary>
        /// Read-only BSTR with no setter; C# cannot assign it.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027086)]
        string OrderID {
            [System.Runtime.InteropServices.DispIdAttribute(1745027086)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
        }
        
        /// <summary>
        /// Read-write BSTR. CreditorID is a separate read-write property, and NewOrder takes its
        /// own sCreditorID argument.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027085)]
        string CreditorNo {
            [System.Runtime.InteropServices.DispIdAttribute(1745027085)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
            [System.Runtime.InteropServices.DispIdAttribute(1745027085)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            [param: System.Runtime.InteropServices.In()]
            [param: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            set;
        }
        
        /// <summary>
        /// Read-write BSTR under DispId 1745027084, sent In by the setter.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027084)]
        string Attention {
            [System.Runtime.InteropServices.DispIdAttribute(1745027084)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
            [System.Runtime.InteropServices.DispIdAttribute(1745027084)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            [param: System.Runtime.InteropServices.In()]
            [param: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            set;
        }
        
        /// <summary>
        /// Read-write BSTR; the getter and setter share DispId 1745027083.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027083)]
        string ContactBy {
            [System.Runtime.InteropServices.DispIdAttribute(1745027083)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
            [System.Runtime.InteropServices.DispIdAttribute(1745027083)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            [param: System.Runtime.InteropServices.In()]
            [param: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            set;
        }
        
        /// <summary>
        /// Read-write DateTime converted to and from an OLE DATE, which stores days as a double;
        /// sub-millisecond parts of the ticks are lost in the round trip.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027082)]
        System.DateTime OrderDate {
            [System.Runtime.InteropServices.DispIdAttribute(1745027082)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
            [System.Runtime.InteropServices.DispIdAttribute(1745027082)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            [param: System.Runtime.InteropServices.In()]
            set;
        }
        
        /// <summary>
        /// Read-write DateTime under DispId 1745027081, separate from the read-only
        /// LastSavedDateTime.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027081)]
        System.DateTime LastModified {
            [System.Runtime.InteropServices.DispIdAttribute(1745027081)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
            [System.Runtime.InteropServices.DispIdAttribute(1745027081)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            [param: System.Runtime.InteropServices.In()]
            set;
        }
        
        /// <summary>
        /// Read-only BSTR. Failing HRESULTs still surface as COMException on any call, so this text
        /// is an additional way for the object to report errors, not a replacement for exceptions.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027080)]
        string ErrorMessage {
            [System.Runtime.InteropServices.DispIdAttribute(1745027080)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            get;
        }
        
        /// <summary>
        /// Read-only VARIANT_BOOL under DispId 1745027079.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027079)]
        bool PrintWhenCommit {
            [System.Runtime.InteropServices.DispIdAttribute(1745027079)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
        }
        
        /// <summary>
        /// Read-only bool. JobCostCodeSQL and PostJobCostToGL are separate read-only members.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027078)]
        bool UseJobCosting {
            [System.Runtime.InteropServices.DispIdAttribute(1745027078)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
        }
        
        /// <summary>
        /// Read-only bool. MultiBackToBack is a separate flag at DispId 1745027120.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027077)]
        bool UsesMultiB2BForcePlan {
            [System.Runtime.InteropServices.DispIdAttribute(1745027077)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
        }
        
        /// <summary>
        /// Read-only VARIANT_BOOL with no setter.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027076)]
        bool TaxRateLock {
            [System.Runtime.InteropServices.DispIdAttribute(1745027076)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
        }
        
        /// <summary>
        /// Read-only bool. ReadCreditor passes back a CandidateUsesFX flag by reference, which is a
        /// distinct value.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027075)]
        bool UsesFX {
            [System.Runtime.InteropServices.DispIdAttribute(1745027075)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
        }
        
        /// <summary>
        /// Read-write short. NewOrder takes its supplier type as
        /// BralaZo.eumBrarerixPurchseSupplierType rather than short, so moving a value between the
        /// two needs an explicit cast in C#.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027074)]
        short OrderSupplierType {
            [System.Runtime.InteropServices.DispIdAttribute(1745027074)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
            [System.Runtime.InteropServices.DispIdAttribute(1745027074)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            [param: System.Runtime.InteropServices.In()]
            set;
        }
        
        /// <summary>
        /// Read-write enum of type eumBrarerixPurchseOrderType; an integer cast to it passes
        /// through unchanged.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027073)]
        BralaZo.eumBrarerixPurchseOrderType OrderType {
            [System.Runtime.InteropServices.DispIdAttribute(1745027073)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
            [System.Runtime.InteropServices.DispIdAttribute(1745027073)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            [param: System.Runtime.InteropServices.In()]
            set;
        }
        
        /// <summary>
        /// Read-write BSTR. ThisSupplierExistsForThisPart takes a CreditorID argument of its own,
        /// so a value set here is not passed to that method automatically.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1745027072)]
        string CreditorID {
            [System.Runtime.InteropServices.DispIdAttribute(1745027072)]
            [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            get;
            [System.Runtime.InteropServices.DispIdAttribute(1745027072)]
            [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
            [param: System.Runtime.InteropServices.In()]
            [param: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)]
            set;
        }
        
        /// <summary>
        /// Takes the line key as an In BSTR and returns a bool. A false result and a COMException
        /// from a failing HRESULT are separate outcomes, so handle both.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1610809431)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        bool RemoveLine([System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string sLineKey);
        
        /// <summary>
        /// Both arguments are In BSTRs, so neither the line key nor the new inventory id is written
        /// back; the result is only the bool.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1610809432)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        bool ChangeInventoryItem([System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string LineKey, [System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string NewInventoryID);
        
        /// <summary>
        /// NewKey is a ref VARIANT in both directions: pass a variable, which may start as null and
        /// is then sent as an empty VARIANT, and read the key the object writes back. LineNumber
        /// has a C# default of -1, so AddNonInventoryItem("P1", ref key) sends -1.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1610809433)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        BralaZo.enumBralaZoReturnCodes AddNonInventoryItem([System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string PartNo, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)] ref object NewKey, [System.Runtime.InteropServices.In()] int LineNumber = -1);
        
        /// <summary>
        /// LineNumber is made optional by Optional and DefaultParameterValue(-1), and InvoiceLineID
        /// by Optional and DefaultParameterValue(""). For COM methods C# allows a ref optional
        /// argument to be left out: AddInventoryItem(id, ref key) sends -1 and a temporary empty
        /// string, and whatever the object writes into that temporary is discarded.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1610809434)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        BralaZo.enumBralaZoReturnCodes AddInventoryItem([System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string InventoryID, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)] ref object NewKey, [System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.Optional()] [System.Runtime.InteropServices.DefaultParameterValue(-1)] int LineNumber, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] [System.Runtime.InteropServices.Optional()] [System.Runtime.InteropServices.DefaultParameterValue("")] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] ref string InvoiceLineID);
        
        /// <summary>
        /// Same shape as AddNonInventoryItem: the text goes In as a BSTR, NewKey comes back through
        /// a ref VARIANT, and leaving out LineNumber sends -1.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1610809435)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        BralaZo.enumBralaZoReturnCodes AddComment([System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string CommentText, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)] ref object NewKey, [System.Runtime.InteropServices.In()] int LineNumber = -1);
        
        /// <summary>
        /// Only ReadMode is required: ReadOrder(mode) sends an empty SeedValue, the sort text
        /// PO_Main.OrderNo and IgnoreOrderType false. C# compiles default values into each call
        /// site, so changing a default here affects a caller only once that caller is recompiled.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1610809436)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        bool ReadOrder([System.Runtime.InteropServices.In()] BralaZo.eumBrarerixPurchseOrderReadModes ReadMode, [System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string SeedValue = "", [System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string sSortBy = "PO_Main.OrderNo", [System.Runtime.InteropServices.In()] bool IgnoreOrderType = false);
        
        /// <summary>
        /// Both arguments go In; the supplier type is passed as the enum's underlying integer, and
        /// the bool return is the only result in the signature.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1610809437)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        bool NewOrder([System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string sCreditorID, [System.Runtime.InteropServices.In()] BralaZo.eumBrarerixPurchseSupplierType NewOrderType);
        
        /// <summary>
        /// WriteHandle is a short with a C# default of -1, so SaveOrder() sends -1;
        /// MoveToWorkflowStep has the same parameter and default.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1610809438)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        bool SaveOrder([System.Runtime.InteropServices.In()] short WriteHandle = -1);
        
        /// <summary>
        /// Three In BSTRs go in, and the method returns a bool while also passing back Exists and
        /// IN_Creditor_RecID by reference. Both ref values are sent to the object as well, so C#
        /// needs them initialized first, and the return value and Exists are separate booleans that
        /// should not be treated as interchangeable.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1610809443)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        bool ThisSupplierExistsForThisPart([System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string CreditorID, [System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string InventoryID, [System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string IN_Region_RecID, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] ref bool Exists, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] ref string IN_Creditor_RecID);
        
        /// <summary>
        /// Returns void, so the only failure signal this declaration allows is a COMException
        /// raised from a failing HRESULT.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1610809446)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        void CloseOrder();
        
        /// <summary>
        /// Void with no parameters; like CloseOrder, errors can reach the caller only as
        /// exceptions.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1610809447)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        void UncloseOrder();
        
        /// <summary>
        /// Void method under DispId 1610809455 with no arguments and no return value.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1610809455)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        void CleanUp();
        
        /// <summary>
        /// InventoryID goes In; every parameter after it is ref and In and Out, so C# needs an
        /// initialized variable for each, its current value is sent to the object, and it is
        /// overwritten by whatever the object writes back. The last three, SupplierID, Cubic and
        /// Weight, are marked Optional and may be omitted, as a COM call allows.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1610809456)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        bool ReadInventoryItem([System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string InventoryID, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] ref string PartNo, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] ref string Description, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] ref short DecimalPlaces, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] ref bool PhysicalItem, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] ref string ClassificationID, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] ref string ClassDescription, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] ref string GSTInwardsID, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] ref double GSTInwardsRate, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] ref string GSTInwardsDescription, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] ref double LastCost, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] ref short InventoryStatus, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] ref string Units, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] ref string IN_Creditor_RecID, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] ref string CreditorPartNo, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] ref string IN_SupplierWarehouse_RecID, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] ref bool SupplierItem, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] ref double SupplierWarehouseMinOrderUnits, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] ref short SupplierWarehouseDeliveryDays, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] ref double SupplierWarehouseSuppliersCost, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] ref double SupplierWarehouseHomeSuppliersCost, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] [System.Runtime.InteropServices.Optional()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] ref string SupplierID, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] [System.Runtime.InteropServices.Optional()] ref double Cubic, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] [System.Runtime.InteropServices.Optional()] ref double Weight);
        
        /// <summary>
        /// Four In values (two BSTR ids, the MonthNo short and the MinOrderUnits double) are
        /// followed by nine ref doubles, which are sent in and then receive the values the object
        /// writes. MonthNo has the same short range and cast-wrapping behaviour as MonthIn.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1610809457)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        bool ReadStockLevels([System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string InventoryID, [System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string LogicalID, [System.Runtime.InteropServices.In()] short MonthNo, [System.Runtime.InteropServices.In()] double MinOrderUnits, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] ref double QuantityLeft, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] ref double QuantityMinSOH, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] ref double QuantitySafetyMin, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] ref double QuantitySafetyMax, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] ref double QuantityOnOrder, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] ref double QuantityOnBackOrder, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] ref double QuantityTotalBackOrder, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] ref double QuantityAllocated, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] ref double RecommendedReOrderQuantity);
        
        /// <summary>
        /// Three ref BSTRs travel both ways, and GetDefaultClass defaults to false, so
        /// ReadPOClassification(ref id, ref desc, ref ledger) sends false.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1610809459)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        bool ReadPOClassification([System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] ref string POClassID, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] ref string POClassDescription, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] ref string POClassLedgerID, [System.Runtime.InteropServices.In()] bool GetDefaultClass = false);
        
        /// <summary>
        /// ServiceID goes In; ServiceNo is ref, so its starting value is also sent and is replaced
        /// by whatever the object writes.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1610809460)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        bool ReadServiceNo([System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string ServiceID, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] ref string ServiceNo);
        
        /// <summary>
        /// Single In BSTR, with a bool result; a null inventory id is sent as a null BSTR.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1610809461)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        bool IsItemOnOrder([System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string InventoryID);
        
        /// <summary>
        /// All parameters are ref and In and Out, the first id included, so whatever it holds is
        /// sent and may come back changed. CandidateCurrencyDescription is a VARIANT rather than a
        /// BSTR, so it may come back as null, DBNull for VT_NULL, or a string; read it with a type
        /// check or Convert.ToString.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1610809462)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        bool ReadCreditor([System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] ref string CandidateCreditorID, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] ref string CandidateAccountNo, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] ref string CandidateName, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] ref string CandidateWorkflowID, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] ref string CandidateFax, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] ref string CandidateEmailAddress, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] ref bool CandidateUsesFX, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] ref string CandidateCurrencyID, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)] ref object CandidateCurrencyDescription, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] ref short CandidateFXDecimals, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] ref double CandidateFXRate, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] ref double CandidateMinPOValue, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] ref double CandidateMaxPOValue);
        
        /// <summary>
        /// CandidateLogicalID goes In, and the two ref strings are sent and then overwritten with
        /// what the object writes back.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1610809463)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        bool ReadDefaultInTransitWarehouse([System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string CandidateLogicalID, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] ref string InTransitID, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] ref string InTransitDescription);
        
        /// <summary>
        /// CandidateLogicalID goes In, followed by nine ref BSTRs; each must be an initialized
        /// string variable, and a null one is sent as a null BSTR before the object writes its
        /// value.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1610809464)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        bool ReadWarehouse([System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string CandidateLogicalID, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] ref string CandidateLogicalDescription, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] ref string CandidatePhysicalDescription, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] ref string CandidateAddressLine1, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] ref string CandidateAddressLine2, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] ref string CandidateAddressLine3, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] ref string CandidateAddressLine4, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] ref string CandidatePostCode, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] ref string CandidatePhone, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] ref string CandidateFax);
        
        /// <summary>
        /// One In id followed by ref description, OrderUnits double, DeliveryDays short and
        /// SuppliersCost double; each ref value is sent and then written back.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1610809465)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        bool ReadSupplierWarehouse([System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string SupplierWarehouseID, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] ref string SupplierWarehouseDescription, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] ref double OrderUnits, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] ref short DeliveryDays, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] ref double SuppliersCost);
        
        /// <summary>
        /// TaxID goes In; the ref parameter named TaxRate is a double and has nothing to do with
        /// the TaxRate property's object type.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1610809466)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        bool ReadTaxRate([System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string TaxID, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] ref string TaxDescription, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] ref double TaxRate);
        
        /// <summary>
        /// InvoiceID goes In, and the three ref BSTRs return the invoice number and the two debtor
        /// fields.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1610809467)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        bool ReadB2BInvoiceDetails([System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string InvoiceID, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] ref string InvoiceNo, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] ref string DebtorAccountNo, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] ref string DebtorName);
        
        /// <summary>
        /// Takes no arguments and reports through a BralaZo.enumBralaZoReturnCodes value; compare
        /// the result with named members rather than raw integers, and expect a failing HRESULT to
        /// throw instead of returning a code.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1610809475)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        BralaZo.enumBralaZoReturnCodes ReadSystemSettings();
        
        /// <summary>
        /// No arguments; the result is a BralaZo.enumBralaZoReturnCodes value, separate from the
        /// ShippingAddress getter.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1610809476)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        BralaZo.enumBralaZoReturnCodes ReadShippingAddress();
        
        /// <summary>
        /// Parameterless call returning the shared return-code enum under DispId 1610809477.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1610809477)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        BralaZo.enumBralaZoReturnCodes ReadNoteTypes();
        
        /// <summary>
        /// No arguments; returns a BralaZo.enumBralaZoReturnCodes value, and any unnamed integer
        /// from the COM side arrives as an unnamed enum value.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1610809481)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        BralaZo.enumBralaZoReturnCodes ReadTodos();
        
        /// <summary>
        /// Parameterless; the return code is the only result this signature provides.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1610809482)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        BralaZo.enumBralaZoReturnCodes ReadNotes();
        
        /// <summary>
        /// Six required In values; since none is optional, ReminderDueDate must be supplied even
        /// when ReminderFlag is false, and it is converted to an OLE DATE on the way.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1610809483)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        BralaZo.enumBralaZoReturnCodes AddNote([System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string NoteTypeKey, [System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string LastSavedByStaffID, [System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string NoteText, [System.Runtime.InteropServices.In()] bool ReminderFlag, [System.Runtime.InteropServices.In()] System.DateTime ReminderDueDate, [System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string ReminderStaffID);
        
        /// <summary>
        /// Key goes In as a BSTR; the result is a BralaZo.enumBralaZoReturnCodes value.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1610809484)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        BralaZo.enumBralaZoReturnCodes RemoveNote([System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Key);
        
        /// <summary>
        /// CandidateStaffID goes In; StaffFName and StaffSName are ref VARIANTs and may come back
        /// as null, DBNull or a string. EmailAddress and EmailDisplayName are optional ref BSTRs
        /// that a COM call may leave out.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1610809485)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        bool ReadStaff([System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string CandidateStaffID, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)] ref object StaffFName, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)] ref object StaffSName, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] [System.Runtime.InteropServices.Optional()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] ref string EmailAddress, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] [System.Runtime.InteropServices.Optional()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] ref string EmailDisplayName);
        
        /// <summary>
        /// POrderXML is a ref VARIANT, so the caller receives an object whose runtime type must be
        /// checked before use. SaveToDisk and FullPath are Optional without a declared default, and
        /// XSLTFileName and XSLTString default to empty strings, so GenerateXML(ref xml) sends both
        /// of those as "".
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1610809489)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        BralaZo.enumBralaZoReturnCodes GenerateXML([System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)] ref object POrderXML, [System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.Optional()] bool SaveToDisk, [System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.Optional()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string FullPath, [System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string XSLTFileName = "", [System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string XSLTString = "");
        
        /// <summary>
        /// One In BSTR and a return-code result; the string is passed as given, and a null one goes
        /// as a null BSTR.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1610809490)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        BralaZo.enumBralaZoReturnCodes ConsumeXML([System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string XMLString);
        
        /// <summary>
        /// Eight required In BSTRs come first, then EmailMessageID defaulting to "" and
        /// RequestReadReceipt defaulting to false. The method is void, so problems can surface only
        /// as exceptions.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1610809492)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        void AddEmailLog([System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Subject, [System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string EmailTo, [System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string From, [System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string CC, [System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string BCC, [System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Attachments, [System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string FileID, [System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Body, [System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string EmailMessageID = "", [System.Runtime.InteropServices.In()] bool RequestReadReceipt = false);
        
        /// <summary>
        /// All three parameters are ref BSTRs in both directions, so CandidateWorkflowID's current
        /// value is sent and may be replaced along with the name and description.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1610809494)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        bool ReadWorkflow([System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] ref string CandidateWorkflowID, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] ref string CandidateName, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] ref string CandidateDescription);
        
        /// <summary>
        /// The requested step is an In enum value, and WriteHandle defaults to -1 as in SaveOrder;
        /// the bool result and a thrown COMException are separate outcomes.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1610809495)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        bool MoveToWorkflowStep([System.Runtime.InteropServices.In()] BralaZo.eumBrarerixPurchseOrderStatus RequestedWorkflowStep, [System.Runtime.InteropServices.In()] short WriteHandle = -1);
        
        /// <summary>
        /// Parameterless and returns a bool. WorkflowStepCollection is a separate property, and no
        /// link between the two is declared here.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1610809496)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        bool ReadWorkflowSteps();
        
        /// <summary>
        /// The step enum and WorkFlowID go In; the VBA.Collection is ref and In and Out, so the
        /// caller may pass null or an existing collection, and after the call the variable may
        /// refer to a different collection whose items are VARIANTs.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1610809497)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        bool GetNextWorkflowStep([System.Runtime.InteropServices.In()] BralaZo.eumBrarerixPurchseOrderStatus CurrentWorkflowStep, [System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string WorkFlowID, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)] ref VBA.Collection PossibleNextWorkFlowSteps);
        
        /// <summary>
        /// Same shape as GetNextWorkflowStep. A named argument must use the parameter spelling
        /// PossiblePrevousWorkFlowSteps exactly as declared.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1610809498)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        bool GetPreviousWorkflowStep([System.Runtime.InteropServices.In()] BralaZo.eumBrarerixPurchseOrderStatus CurrentWorkflowStep, [System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string WorkFlowID, [System.Runtime.InteropServices.In(), System.Runtime.InteropServices.Out()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)] ref VBA.Collection PossiblePrevousWorkFlowSteps);
        
        /// <summary>
        /// Key goes In as a BSTR, and the result is a BralaZo.enumBralaZoReturnCodes value.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1610809499)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        BralaZo.enumBralaZoReturnCodes MarkToDoAsRead([System.Runtime.InteropServices.In()] [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Key);
        
        /// <summary>
        /// Takes no arguments and returns only a return code, so any new identifiers it creates are
        /// not passed back through this signature.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(1610809533)]
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        BralaZo.enumBralaZoReturnCodes CopyPurchasesOrder();
    }
}
