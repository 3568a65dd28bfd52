/*
 * Declares managed bindings for a set of COM types so .NET code can call them. The bindings cover
 * one event interface, several interfaces that each expose a CleanUp call, a form collection, and
 * one creatable form class. No member here has a managed body: InternalCall with Runtime code type
 * makes the runtime forward each call to the underlying COM object. The collection's Add returns a
 * form object. The two delegates have the same empty signature as the two event notifications.
 */
namespace ZalnoVik {
    
    #region Interfaces
    
    /// <summary>
    /// Marked InterfaceIsIDispatch, so calls go through IDispatch::Invoke by DispId rather than by
    /// vtable slot. The DispIds 1 and 2 must match the COM side, or the notifications are not
    /// matched to these methods.
    /// </summary>
    [System.Runtime.InteropServices.ComImportAttribute()]
    [System.Runtime.InteropServices.InterfaceTypeAttribute(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIDispatch)]
    [System.Runtime.InteropServices.GuidAttribute("F9534D83-F6EF-4863-A37C-E56AA3EAD33B")]
    [System.Runtime.InteropServices.TypeLibTypeAttribute(4240)]
    public interface __clsSysProfile {
        
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [System.Runtime.InteropServices.DispIdAttribute(1)]
        void SystemProfileChanged();
        
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [System.Runtime.InteropServices.DispIdAttribute(2)]
        void Saved();
    }
    
    /// <summary>
    /// Without an InterfaceType attribute the interface defaults to dual, so vtable binding follows
    /// member declaration order. Reordering or inserting members here shifts the slots and sends
    /// calls to the wrong COM method.
    /// </summary>
    [System.Runtime.InteropServices.ComImportAttribute()]
    [System.Runtime.InteropServices.GuidAttribute("3865F582-F5BA-4476-BCBD-C12ECA9EB11C")]
    [System.Runtime.InteropServices.TypeLibTypeAttribute(4304)]
    public interface _clsForm {
        
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [System.Runtime.InteropServices.DispIdAttribute(1610809352)]
        void CleanUp();
    }
    
    /// <summary>
    /// Inheriting IEnumerable lets foreach walk the collection; the enumeration itself comes from
    /// the COM GetEnumerator declared below.
    /// </summary>
    [System.Runtime.InteropServices.ComImportAttribute()]
    [System.Runtime.InteropServices.GuidAttribute("55166EAA-A096-437C-BB46-014840D01831")]
    [System.Runtime.InteropServices.TypeLibTypeAttribute(4304)]
    public interface _clsForms : System.Collections.IEnumerable {
        
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [System.Runtime.InteropServices.DispIdAttribute(1610809346)]
        void CleanUp();
        
        /// <summary>
        /// Each string is passed as a BSTR and the result comes back as a COM interface pointer.
        /// The last two parameters carry OptionalAttribute, so late-bound callers may leave them
        /// out.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Interface)]
        [System.Runtime.InteropServices.DispIdAttribute(1610809348)]
        clsForm Add(
                    [System.Runtime.InteropServices.InAttribute()]
                    [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string FormKey, 
                    [System.Runtime.InteropServices.InAttribute()]
                    [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string FormNo, 
                    [System.Runtime.InteropServices.InAttribute()]
                    [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string Caption, 
                    [System.Runtime.InteropServices.InAttribute()] int Icon, 
                    [System.Runtime.InteropServices.InAttribute()]
                    [System.Runtime.InteropServices.OptionalAttribute()]
                    [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string ExternalObject, 
                    [System.Runtime.InteropServices.InAttribute()]
                    [System.Runtime.InteropServices.OptionalAttribute()]
                    [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.BStr)] string ExternalParameters);
        
        /// <summary>
        /// UnmanagedType.Struct marshals the object as a VARIANT, so the argument's runtime type
        /// decides what the COM side receives. With In and Out, any change the callee makes to the
        /// VARIANT is copied back into the caller's variable.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [System.Runtime.InteropServices.DispIdAttribute(1610809349)]
        void Remove(
                    [System.Runtime.InteropServices.InAttribute()]
                    [System.Runtime.InteropServices.OutAttribute()]
                    [System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.Struct)] ref object vntIndexKey);
        
        /// <summary>
        /// DispId -4 is the standard DISPID_NEWENUM. The custom marshaler wraps the returned COM
        /// IEnumVARIANT as a managed IEnumerator, which is what makes the IEnumerable base usable.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.CustomMarshaler, MarshalType="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler" +
            ", CustomMarshalers, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11" +
            "d50a3a")]
        [System.Runtime.InteropServices.DispIdAttribute(-4)]
        System.Collections.IEnumerator GetEnumerator();
    }
    
    /// <summary>
    /// Same shape as _clsForm: a dual interface whose only declared member is CleanUp, bound by its
    /// single vtable slot.
    /// </summary>
    [System.Runtime.InteropServices.ComImportAttribute()]
    [System.Runtime.InteropServices.GuidAttribute("5CB7A119-BD92-44FD-9702-8FF2ABE11F71")]
    [System.Runtime.InteropServices.TypeLibTypeAttribute(4304)]
    public interface _clsLogicalPrinter {
        
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [System.Runtime.InteropServices.DispIdAttribute(1610809358)]
        void CleanUp();
    }
    
    /// <summary>
    /// Again a dual interface with CleanUp as the only declared member, so the same slot-order rule
    /// applies if members are added.
    /// </summary>
    [System.Runtime.InteropServices.ComImportAttribute()]
    [System.Runtime.InteropServices.GuidAttribute("9D87A42E-BB82-468A-8AFF-BF6D9DBA91C6")]
    [System.Runtime.InteropServices.TypeLibTypeAttribute(4304)]
    public interface _clsSalesOrderReport {
        
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [System.Runtime.InteropServices.DispIdAttribute(1610809359)]
        void CleanUp();
    }
    
    #endregion
    
    #region Delegates
    
    /// <summary>
    /// ComVisible false keeps the delegate out of any COM type export; it takes no arguments to
    /// match the Saved notification.
    /// </summary>
    [System.Runtime.InteropServices.ComVisibleAttribute(false)]
    public delegate void __clsSysProfile_SavedEventHandler();
    
    /// <summary>
    /// Parameterless to match the SystemProfileChanged notification; also hidden from COM export.
    /// </summary>
    [System.Runtime.InteropServices.ComVisibleAttribute(false)]
    public delegate void __clsSysProfile_SystemProfileChangedEventHandler();
    #endregion
    
    #region CoClasses
    
    /// <summary>
    /// With ComImport, the Guid here is the class ID, so constructing this class with new asks COM
    /// to create that object. ClassInterfaceType.None means no automatic class interface is
    /// generated; callers reach the object only through the interfaces listed.
    /// </summary>
    [System.Runtime.InteropServices.ComImportAttribute()]
    [
        System.Runtime.InteropServices.GuidAttribute("05A725C5-A324-47CF-B2BD-4241C68B88E9"), 
        System.Runtime.InteropServices.ClassInterfaceAttribute(System.Runtime.InteropServices.ClassInterfaceType.None)
    ]
    [System.Runtime.InteropServices.TypeLibTypeAttribute(System.Runtime.InteropServices.TypeLibTypeFlags.FCanCreate)]
    public class clsFormClass : _clsForm, clsForm {
        
        /// <summary>
        /// Uses the same DispId as _clsForm.CleanUp, so both declarations resolve to one COM
        /// method. Being extern virtual, the call has no managed body and is forwarded to the COM
        /// instance.
        /// </summary>
        [System.Runtime.CompilerServices.MethodImplAttribute(System.Runtime.CompilerServices.MethodImplOptions.InternalCall, MethodCodeType=System.Runtime.CompilerServices.MethodCodeType.Runtime)]
        [System.Runtime.InteropServices.DispIdAttribute(1610809352)]
        public virtual extern void CleanUp();
    }
    #endregion
}
