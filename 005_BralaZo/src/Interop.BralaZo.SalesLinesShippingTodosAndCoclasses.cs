namespace BralaZo
{
	using System;
	using System.Runtime.CompilerServices;
	using System.Runtime.InteropServices;

	/// <summary>
	/// The Guid is the interface identity COM uses in QueryInterface, so it must stay exactly as
	/// registered or the cast from a COM object fails at run time.
	/// </summary>
	[ComImport,
	 TypeLibType(4304),
	 Guid("7D352CA1-66AA-4CF7-A80A-E1E715CD3AF2")]
	public interface _clsSalesOrderLines : System.Collections.IEnumerable
	{
		/// <summary>
		/// The line is passed by reference and marshaled both ways, so the COM side may replace the
		/// caller's variable. The returned line is what the collection holds.
		/// </summary>
		[DispId(0x60030001)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		[return: MarshalAs(UnmanagedType.Interface)]
		clsSalesOrderLine Add([In, Out, MarshalAs(UnmanagedType.Interface)] ref clsSalesOrderLine oNewLine);
		/// <summary>
		/// The key is marshaled as a VARIANT, so either a numeric position or a string key can be
		/// passed without a separate overload.
		/// </summary>
		[DispId(0x60030002)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		void Remove([In, Out, MarshalAs(UnmanagedType.Struct)] ref object vntIndexKey);
		/// <summary>
		/// The custom marshaler wraps the COM IEnumVARIANT as a managed IEnumerator, which lets
		/// foreach walk the lines. FHidden only keeps the member out of type library browsers.
		/// </summary>
		[TypeLibFunc(TypeLibFuncFlags.FHidden), DispId(-4)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		[return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
		System.Collections.IEnumerator GetEnumerator();
	}

	/// <summary>
	/// Only cleanup is declared here, so other members of this interface are not reachable through
	/// this view.
	/// </summary>
	[ComImport,
	 TypeLibType(4304),
	 Guid("D968DDBA-6302-4927-B335-8A1CC308C1DF")]
	public interface _clsShippingAddress
	{
		[DispId(0x60030010)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		void CleanUp();
	}

	[ComImport,
	 TypeLibType(4304),
	 Guid("9ED8470F-BD50-4833-AAF5-CD0D64B64F43")]
	public interface _clsTodos : System.Collections.IEnumerable
	{
		/// <summary>
		/// Unlike the sales lines enumerator, this one is not hidden, but it marshals the same way
		/// into a managed IEnumerator.
		/// </summary>
		[DispId(-4)]
		[MethodImpl(MethodImplOptions.InternalCall)]
		[return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
		System.Collections.IEnumerator GetEnumerator();
	}

	/// <summary>
	/// FCanCreate allows construction with new, which activates the COM class with this Guid.
	/// ClassInterface None means COM clients reach it only through the listed interfaces. The
	/// double-null-terminated string names the event source interface that the add and remove
	/// methods bind to.
	/// </summary>
	[ComImport,
	 TypeLibType(TypeLibTypeFlags.FCanCreate),
	 Guid("1A6F2BFD-1C87-47CF-A006-A4B5B5279907"),
	 ComSourceInterfaces("BralaZo.__clsCustomSettings\0\0"),
	 ClassInterface(ClassInterfaceType.None)]
	public class clsCustomSettingsClass : _clsCustomSettings, clsCustomSettings, __clsCustomSettings_Event, System.Collections.IEnumerable
	{
		[DispId(-4), MethodImpl(MethodImplOptions.InternalCall)]
		[return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
		public virtual extern System.Collections.IEnumerator GetEnumerator();
		/// <summary>
		/// Both strings travel as BSTRs. Calling this asks the COM object to fire
		/// CustomSettingChanged with the given key and field name, so subscribed handlers run on
		/// the COM side's call.
		/// </summary>
		[DispId(0x6003000C), MethodImpl(MethodImplOptions.InternalCall)]
		public virtual extern void RaiseCustomSettingChangedEvent([In, MarshalAs(UnmanagedType.BStr)] string Key, [In, MarshalAs(UnmanagedType.BStr)] string FieldName);

		/// <summary>
		/// The getter and setter share one dispatch id because they are the get and put halves of
		/// one COM property. Changing either id alone would split the property.
		/// </summary>
		[DispId(0x68030001), MethodImpl(MethodImplOptions.InternalCall)]
		public virtual extern bool get_SupressEvents();
		/// <summary>
		/// The flag is passed by reference and marshals as a COM VARIANT_BOOL, so a caller needs a
		/// variable rather than a literal.
		/// </summary>
		[DispId(0x68030001), MethodImpl(MethodImplOptions.InternalCall)]
		public virtual extern void set_SupressEvents([In, Out] ref bool p0);
		/// <summary>
		/// Adding a handler subscribes through the COM connection point for the source interface.
		/// Removing the same delegate instance is what ends the subscription.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall)]
		public virtual extern void add_CustomSettingChanged(__clsCustomSettings_CustomSettingChangedEventHandler handler);
		[MethodImpl(MethodImplOptions.InternalCall)]
		public virtual extern void remove_CustomSettingChanged(__clsCustomSettings_CustomSettingChangedEventHandler handler);
	}
	
	[ComImport,
	TypeLibType(TypeLibTypeFlags.FCanCreate),
	Guid("D691B65F-B562-46EF-9196-F4F2F211B61F"),
	ComSourceInterfaces("BralaZo.__clsDocument\0\0"),
	ClassInterface(ClassInterfaceType.None)]
	public class clsDocumentClass : _clsDocument, clsDocument, __clsDocument_Event
	{
		/// <summary>
		/// Each get and set pair below shares a dispatch id. The ids are what the COM object
		/// dispatches on, not the method names.
		/// </summary>
		[DispId(0x6803000C), MethodImpl(MethodImplOptions.InternalCall)]
		[return: MarshalAs(UnmanagedType.BStr)]
		public virtual extern string get_PhysicalFileName();
		/// <summary>
		/// String setters take ref BSTR parameters, so the COM side may write a value back into the
		/// caller's string after the call.
		/// </summary>
		[DispId(0x6803000C), MethodImpl(MethodImplOptions.InternalCall)]
		public virtual extern void set_PhysicalFileName([In, Out, MarshalAs(UnmanagedType.BStr)] ref string p0);

		[DispId(0x6803000F), MethodImpl(MethodImplOptions.InternalCall)]
		[return: MarshalAs(UnmanagedType.BStr)]
		public virtual extern string get_DocumentTypeKey();
		[DispId(0x6803000F), MethodImpl(MethodImplOptions.InternalCall)]
		public virtual extern void set_DocumentTypeKey([In, Out, MarshalAs(UnmanagedType.BStr)] ref string p0);

		[DispId(0x68030009), MethodImpl(MethodImplOptions.InternalCall)]
		[return: MarshalAs(UnmanagedType.BStr)]
		public virtual extern string get_LastModifiedByStaffID();
		[DispId(0x68030009), MethodImpl(MethodImplOptions.InternalCall)]
		public virtual extern void set_LastModifiedByStaffID([In, Out, MarshalAs(UnmanagedType.BStr)] ref string p0);

		[DispId(0x6803000B), MethodImpl(MethodImplOptions.InternalCall)]
		[return: MarshalAs(UnmanagedType.BStr)]
		public virtual extern string get_FullPhysicalFileName();
		[DispId(0x6803000B), MethodImpl(MethodImplOptions.InternalCall)]
		public virtual extern void set_FullPhysicalFileName([In, Out, MarshalAs(UnmanagedType.BStr)] ref string p0);

		[DispId(0x6803000D), MethodImpl(MethodImplOptions.InternalCall)]
		[return: MarshalAs(UnmanagedType.BStr)]
		public virtual extern string get_DocumentDescription();
		[DispId(0x6803000D), MethodImpl(MethodImplOptions.InternalCall)]
		public virtual extern void set_DocumentDescription([In, Out, MarshalAs(UnmanagedType.BStr)] ref string p0);

		/// <summary>
		/// CleanUp has its own dispatch id, separate from the property ids, so it is a method call
		/// rather than a property access.
		/// </summary>
		[DispId(0x60030017), MethodImpl(MethodImplOptions.InternalCall)]
		public virtual extern void CleanUp();
		/// <summary>
		/// Changed handlers are attached through the connection point named in ComSourceInterfaces.
		/// Without that attribute these calls would have no source to bind to.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall)]
		public virtual extern void add_Changed(__clsDocument_ChangedEventHandler handler);
		[MethodImpl(MethodImplOptions.InternalCall)]
		public virtual extern void remove_Changed(__clsDocument_ChangedEventHandler handler);
	}

	/// <summary>
	/// This class lists no source interface, so no events are exposed for a document type.
	/// </summary>
	[ComImport,
	TypeLibType(TypeLibTypeFlags.FCanCreate),
	Guid("4B18A7EB-5A3A-4EDD-A0C4-AE6DC3AC5B58"),
	ClassInterface(ClassInterfaceType.None)]
	public class clsDocumentTypeClass : _clsDocumentType, clsDocumentType
	{
		[DispId(0x60030008), MethodImpl(MethodImplOptions.InternalCall)]
		public virtual extern void CleanUp();
	}

	[ComImport,
	TypeLibType(TypeLibTypeFlags.FCanCreate),
	Guid("2E16FAF7-6ADB-477A-B920-B365000FD0A2"),
	ComSourceInterfaces("BralaZo.__clsDocumentTypes\0\0"),
	ClassInterface(ClassInterfaceType.None)]
	public class clsDocumentTypesClass : _clsDocumentTypes, clsDocumentTypes, __clsDocumentTypes_Event, System.Collections.IEnumerable
	{
		[DispId(-4), TypeLibFunc(TypeLibFuncFlags.FHidden), MethodImpl(MethodImplOptions.InternalCall)]
		[return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
		public virtual extern System.Collections.IEnumerator GetEnumerator();
		/// <summary>
		/// The record id, description and default flag go by reference and may be written back. The
		/// timestamp goes in only, marshaled as a COM DATE value.
		/// </summary>
		[DispId(0x60030006), MethodImpl(MethodImplOptions.InternalCall)]
		[return: MarshalAs(UnmanagedType.Interface)]
		public virtual extern clsDocumentType Add([In, Out, MarshalAs(UnmanagedType.BStr)] ref string DocumentTypeRecID, [In, Out, MarshalAs(UnmanagedType.BStr)] ref string Description, [In, Out] ref bool DefaultType, [In] DateTime LastSavedDateTime);
		[DispId(0x60030007), MethodImpl(MethodImplOptions.InternalCall)]
		public virtual extern void Remove([In, Out, MarshalAs(UnmanagedType.Struct)] ref object vntIndexKey);
		/// <summary>
		/// The document type is passed by reference and the result comes back as a
		/// DocumentTypesReturnCodes value. The read events declared below carry the before and
		/// completed notifications.
		/// </summary>
		[DispId(0x60030008), MethodImpl(MethodImplOptions.InternalCall)]
		public virtual extern DocumentTypesReturnCodes ReadRecords([In, Out] ref int DocumentType);
		[DispId(0x60030009), MethodImpl(MethodImplOptions.InternalCall)]
		public virtual extern void CleanUp();
		[DispId(0x6003000A), MethodImpl(MethodImplOptions.InternalCall)]
		public virtual extern void Setup();
		[DispId(0x6003000D), MethodImpl(MethodImplOptions.InternalCall)]
		public virtual extern void ClearError();
		/// <summary>
		/// Three events share one source interface, so one connection point serves the before-read,
		/// read-completed and changed handlers.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall)]
		public virtual extern void add_DocumentTypesReadBefore(__clsDocumentTypes_DocumentTypesReadBeforeEventHandler handler);
		[MethodImpl(MethodImplOptions.InternalCall)]
		public virtual extern void remove_DocumentTypesReadBefore(__clsDocumentTypes_DocumentTypesReadBeforeEventHandler handler);
		[MethodImpl(MethodImplOptions.InternalCall)]
		public virtual extern void add_DocumentTypesReadCompleted(__clsDocumentTypes_DocumentTypesReadCompletedEventHandler handler);
		[MethodImpl(MethodImplOptions.InternalCall)]
		public virtual extern void remove_DocumentTypesReadCompleted(__clsDocumentTypes_DocumentTypesReadCompletedEventHandler handler);
		[MethodImpl(MethodImplOptions.InternalCall)]
		public virtual extern void add_DocumentTypeChanged(__clsDocumentTypes_DocumentTypeChangedEventHandler handler);
		[MethodImpl(MethodImplOptions.InternalCall)]
		public virtual extern void remove_DocumentTypeChanged(__clsDocumentTypes_DocumentTypeChangedEventHandler handler);
	}

	/// <summary>
	/// Email logs expose only enumeration through this class, with no add, remove or events
	/// declared.
	/// </summary>
	[ComImport,
	TypeLibType(TypeLibTypeFlags.FCanCreate),
	Guid("1F8655C3-FE15-4C46-B789-9024BD7A5870"),
	ClassInterface(ClassInterfaceType.None)]
	public class clsEmailLogsClass : _clsEmailLogs, clsEmailLogs, System.Collections.IEnumerable
	{
		[DispId(-4), MethodImpl(MethodImplOptions.InternalCall)]
		[return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
		public virtual extern System.Collections.IEnumerator GetEnumerator();
	}

	[ComImport,
	TypeLibType(TypeLibTypeFlags.FCanCreate),
	Guid("586C2893-E87C-47AA-9C56-8C2753CBAEE8"),
	ClassInterface(ClassInterfaceType.None)]
	public class clsNoteClass : _clsNote, clsNote
	{
		/// <summary>
		/// As in the document class, property getters and setters are paired by shared dispatch
		/// ids, and every string crosses as a BSTR.
		/// </summary>
		[DispId(0x6803000B), MethodImpl(MethodImplOptions.InternalCall)]
		[return: MarshalAs(UnmanagedType.BStr)]
		public virtual extern string get_NoteTypeKey();
		[DispId(0x6803000B), MethodImpl(MethodImplOptions.InternalCall)]
		public virtual extern void set_NoteTypeKey([In, Out, MarshalAs(UnmanagedType.BStr)] ref string p0);

		[DispId(0x68030009), MethodImpl(MethodImplOptions.InternalCall)]
		[return: MarshalAs(UnmanagedType.BStr)]
		public virtual extern string get_LastModifiedByStaffID();
		[DispId(0x68030009), MethodImpl(MethodImplOptions.InternalCall)]
		public virtual extern void set_LastModifiedByStaffID([In, Out, MarshalAs(UnmanagedType.BStr)] ref string p0);

		[DispId(0x68030003), MethodImpl(MethodImplOptions.InternalCall)]
		[return: MarshalAs(UnmanagedType.BStr)]
		public virtual extern string get_ReminderStaffID();
		[DispId(0x68030003), MethodImpl(MethodImplOptions.InternalCall)]
		public virtual extern void set_ReminderStaffID([In, Out, MarshalAs(UnmanagedType.BStr)] ref string p0);

		/// <summary>
		/// The note text setter passes its string by reference like the others, so the caller's
		/// variable may change after the call.
		/// </summary>
		[DispId(0x6803000A), MethodImpl(MethodImplOptions.InternalCall)]
		[return: MarshalAs(UnmanagedType.BStr)]
		public virtual extern string get_NoteText();
		[DispId(0x6803000A), MethodImpl(MethodImplOptions.InternalCall)]
		public virtual extern void set_NoteText([In, Out, MarshalAs(UnmanagedType.BStr)] ref string p0);
	}
}
