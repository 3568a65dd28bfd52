/*
 * Declares a runtime-callable wrapper for a creatable COM collection of forms. No method has a
 * managed body: the runtime forwards each call to the COM object by its DispId. Add takes a form
 * key, number, caption, icon and two optional strings, and returns a clsForm interface. Remove
 * takes a variant index or key by reference. Enumeration goes through the COM enumerator, and
 * FormSettingChanged handlers are attached through the event source interface.
 */
using System.Collections;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace ZalnoVik
{
    [ComImport]
    [TypeLibType(TypeLibTypeFlags.FCanCreate)]
    [ComSourceInterfaces("ZalnoVik.__clsForms\0\0")]
    [Guid("77D6E91C-4928-4FA0-9B50-0A44F9A6B43A")]
    [ClassInterface(ClassInterfaceType.None)]
    public class clsFormsClass : _clsForms, clsForms, __clsForms_Event, IEnumerable
    { 
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1610809346)]
        public virtual extern void CleanUp();
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1610809348)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern clsForm Add([In, MarshalAs(UnmanagedType.BStr)] string FormKey, [In, MarshalAs(UnmanagedType.BStr)] string FormNo, [In, MarshalAs(UnmanagedType.BStr)] string Caption, [In] int Icon, [In, Optional, MarshalAs(UnmanagedType.BStr)] string ExternalObject, [In, Optional, MarshalAs(UnmanagedType.BStr)] string ExternalParameters);
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1610809349)]
        public virtual extern void Remove([In, Out, MarshalAs(UnmanagedType.Struct)] ref object vntIndexKey);
        /// <summary>
        /// DispId -4 is the standard COM new-enum identifier, so a foreach over this object asks
        /// the COM side for an IEnumVARIANT, which the custom marshaler wraps as a managed
        /// IEnumerator.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(-4)]
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType = "System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        public virtual extern IEnumerator GetEnumerator();
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void add_FormSettingChanged(__clsForms_FormSettingChangedEventHandler handler);
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void remove_FormSettingChanged(__clsForms_FormSettingChangedEventHandler handler);
    }
}
