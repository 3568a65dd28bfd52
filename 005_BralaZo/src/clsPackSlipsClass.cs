/*
 * Wraps a COM pack-slip collection for .NET. Add, Remove and enumeration are extern InternalCall
 * members that the runtime routes to the COM object, and this class declares no event source.
 */
using System;
using System.Collections;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace BralaZo
{
    /// <summary>
    /// With ClassInterfaceType.None, callers reach these members only through the implemented
    /// interfaces.
    /// </summary>
    [TypeLibType(TypeLibTypeFlags.FCanCreate)]
    [Guid("603D385F-D116-441A-B5A6-AF2325C77B25")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComImport]
    public class clsPackSlipsClass : _clsPackSlips, clsPackSlips, IEnumerable
    {
        /// <summary>
        /// Each argument is marked In and Out by reference, so the COM side may rewrite PackSlipID,
        /// SlipNo, SlipDate, ReceivalType or sKey and the caller sees those values. The sKey
        /// argument may be omitted.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1610809345)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern clsPackSlip Add([In][Out][MarshalAs(UnmanagedType.BStr)] ref string PackSlipID, [In][Out][MarshalAs(UnmanagedType.BStr)] ref string SlipNo, [In][Out] ref DateTime SlipDate, [In][Out] ref short ReceivalType, [In][Out][Optional][MarshalAs(UnmanagedType.BStr)] ref string sKey);

        /// <summary>
        /// The argument is marshaled as a VARIANT, so the caller can pass any type the COM
        /// collection accepts.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1610809346)]
        public virtual extern void Remove([In][Out][MarshalAs(UnmanagedType.Struct)] ref object vntIndexKey);

        /// <summary>
        /// TypeLibFuncFlags.FHidden hides this member from browsers; DispId -4 makes it the COM enumerator
        /// that foreach uses.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [TypeLibFunc(TypeLibFuncFlags.FHidden)]
        [DispId(-4)]
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType = "System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        public virtual extern IEnumerator GetEnumerator();
    }
}
