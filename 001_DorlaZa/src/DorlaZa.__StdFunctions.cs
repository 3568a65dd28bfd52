/*
 * Declares the dispatch-only event interface raised by the same COM component, together with a
 * delegate type whose signature matches its single event.
 */
#pragma warning disable 1591

namespace DorlaZa
{
    using global::System;
    using global::System.Runtime.InteropServices;
    using global::System.Runtime.InteropServices.ComTypes;

    /// <summary>
    /// Source (event) interface of the dialog, declared dispatch-only (InterfaceIsIDispatch). Events
    /// arrive through IDispatch::Invoke by DispId alone.
    /// </summary>
    [global::System.Runtime.InteropServices.GuidAttribute("4B89DADF-22A2-4B45-BC61-97CF31C69BC0")]
    
    [global::System.Runtime.InteropServices.TypeLibTypeAttribute(4240)]
    [global::System.Runtime.InteropServices.InterfaceTypeAttribute(global::System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIDispatch)]
    [global::System.Runtime.InteropServices.ComImport()]
    public interface __StdFunctions
    {
        
        /// <summary>
        /// PreserveSig keeps the native signature instead of turning a failing HRESULT into an
        /// exception. Message is an In/Out by-ref BSTR, so a value a handler assigns can be copied
        /// back to the raiser.
        /// </summary>
        [global::System.Runtime.CompilerServices.MethodImplAttribute(global::System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | global::System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        [global::System.Runtime.InteropServices.DispIdAttribute(1)]
        void CurrentActivity([global::System.Runtime.InteropServices.InAttribute()] [global::System.Runtime.InteropServices.OutAttribute()] [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] ref string Message);
    }

    /// <summary>
    /// ComVisible(false) keeps this delegate out of COM type export. Its parameter list exactly
    /// mirrors CurrentActivity.
    /// </summary>
    [global::System.Runtime.InteropServices.ComVisible(false)]
    public delegate void __StdFunctions_CurrentActivityEventHandler([global::System.Runtime.InteropServices.InAttribute()] [global::System.Runtime.InteropServices.OutAttribute()] [global::System.Runtime.InteropServices.MarshalAs(global::System.Runtime.InteropServices.UnmanagedType.BStr)] ref string Message);
}
#pragma warning restore 1591
