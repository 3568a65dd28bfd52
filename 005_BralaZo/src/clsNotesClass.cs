/*
 * Exposes a COM notes collection to .NET. Every member is an extern InternalCall, so the runtime
 * forwards each call to the underlying COM object. NoteChanged events arrive through the
 * __clsNotes source interface.
 */
using System;
using System.Collections;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace BralaZo
{
    [TypeLibType(TypeLibTypeFlags.FCanCreate)]
    [Guid("E06CEDB6-228B-42C0-8C90-1A745E03D5B8")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComSourceInterfaces("BralaZo.__clsNotes\0\0")]
    [ComImport]
    public class clsNotesClass : _clsNotes, clsNotes, __clsNotes_Event, IEnumerable
    {
        /// <summary>
        /// Sends Key, plus FieldName if the caller gives one, to the COM object as BSTRs.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1610809346)]
        public virtual extern void RaiseNoteChangedEvent([In][MarshalAs(UnmanagedType.BStr)] string Key, [In][MarshalAs(UnmanagedType.BStr)][Optional][DefaultParameterValue("")] string FieldName);

        /// <summary>
        /// DispId -4 marks the COM new-enum member, and the custom marshaler wraps the COM
        /// enumerator so that foreach works.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(-4)]
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType = "System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        public virtual extern IEnumerator GetEnumerator();
        /// <summary>
        /// Adding a handler hooks it to the COM event source for NoteChanged.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void add_NoteChanged(__clsNotes_NoteChangedEventHandler handler);
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void remove_NoteChanged(__clsNotes_NoteChangedEventHandler handler);
    }
}
