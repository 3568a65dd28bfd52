namespace BralaZo
{
    using System;
    using System.Collections;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    /// <summary>
    /// Coclass interfaces: each default interface under its class's own name, with the events of the
    /// class's source interface where it has one.
    /// </summary>
    [ComImport, Guid("FFC79287-4249-4C02-BC2A-5B2E7940B7F8"), CoClass(typeof(clsCustomSettingsClass))]
    public interface clsCustomSettings : _clsCustomSettings, __clsCustomSettings_Event
    {
    }

    [ComImport, Guid("6293370A-7A06-497B-9921-1511D4AED51C"), CoClass(typeof(clsDocumentClass))]
    public interface clsDocument : _clsDocument, __clsDocument_Event
    {
    }

    [ComImport, Guid("A4780D14-950A-4FEC-B5C0-D26655120603"), CoClass(typeof(clsDocumentTypeClass))]
    public interface clsDocumentType : _clsDocumentType
    {
    }

    [ComImport, Guid("88049986-9995-4843-B924-A30F50A9ED36"), CoClass(typeof(clsDocumentTypesClass))]
    public interface clsDocumentTypes : _clsDocumentTypes, __clsDocumentTypes_Event
    {
    }

    [ComImport, Guid("C8358AA2-1009-4E2D-A567-8248F34BB13F"), CoClass(typeof(clsEmailLogsClass))]
    public interface clsEmailLogs : _clsEmailLogs
    {
    }

    [ComImport, Guid("C1EB9843-9844-4FAF-AD57-2CC7EF04F8D1"), CoClass(typeof(clsNoteClass))]
    public interface clsNote : _clsNote
    {
    }

    [ComImport, Guid("14AEDE80-7AC0-49E4-8170-AB8034A4EF28"), CoClass(typeof(clsNotesClass))]
    public interface clsNotes : _clsNotes, __clsNotes_Event
    {
    }

    [ComImport, Guid("0FA60B53-4854-4CCC-B7DE-452E6A0FC15F"), CoClass(typeof(clsPackSlipsClass))]
    public interface clsPackSlips : _clsPackSlips
    {
    }

    [ComImport, Guid("83077ED3-81DF-473A-876F-D3B2B4FA4AF5"), CoClass(typeof(clsPorderLineClass))]
    public interface clsPorderLine : _clsPorderLine
    {
    }

    [ComImport, Guid("57A38FD1-AC77-48B0-BC7D-5CAF1F77E595"), CoClass(typeof(clsPorderLinesClass))]
    public interface clsPorderLines : _clsPorderLines, __clsPorderLines_Event
    {
    }

    [ComImport, Guid("10C6F123-DE2C-4377-A434-966E8B799640"), CoClass(typeof(clsReOrderMethodClass))]
    public interface clsReOrderMethod : _clsReOrderMethod
    {
    }

    [ComImport, Guid("92DAF3B2-5510-4906-8E02-BA87D960145C"), CoClass(typeof(clsReOrderMethodsClass))]
    public interface clsReOrderMethods : _clsReOrderMethods
    {
    }

    [ComImport, Guid("21A31E6D-4A41-4629-AA1A-EE24F25B7AE2"), CoClass(typeof(clsSalesOrderLineClass))]
    public interface clsSalesOrderLine : _clsSalesOrderLine
    {
    }

    [ComImport, Guid("7D352CA1-66AA-4CF7-A80A-E1E715CD3AF2"), CoClass(typeof(clsSalesOrderLinesClass))]
    public interface clsSalesOrderLines : _clsSalesOrderLines
    {
    }

    [ComImport, Guid("D968DDBA-6302-4927-B335-8A1CC308C1DF"), CoClass(typeof(clsShippingAddressClass))]
    public interface clsShippingAddress : _clsShippingAddress
    {
    }

    [ComImport, Guid("9ED8470F-BD50-4833-AAF5-CD0D64B64F43"), CoClass(typeof(clsTodosClass))]
    public interface clsTodos : _clsTodos, __clsTodos_Event
    {
    }

    /// <summary>
    /// Default interface of clsNotesClass, with the members that class implements.
    /// </summary>
    [ComImport, Guid("14AEDE80-7AC0-49E4-8170-AB8034A4EF28"), TypeLibType(4304)]
    public interface _clsNotes : IEnumerable
    {
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1610809346)]
        void RaiseNoteChangedEvent([In][MarshalAs(UnmanagedType.BStr)] string Key, [In][MarshalAs(UnmanagedType.BStr)][Optional][DefaultParameterValue("")] string FieldName);

        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(-4)]
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType = "System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        new IEnumerator GetEnumerator();
    }

    /// <summary>
    /// One pack slip, as clsPackSlips.Add hands it back.
    /// No class of it is declared and nothing here calls a member of it.
    /// </summary>
    [ComImport, Guid("CFD5247B-A106-496D-8F3E-4CC0345F634E")]
    public interface clsPackSlip
    {
    }

    /// <summary>
    /// The purchase order's documents, with the events of __clsDocuments.
    /// No class of it is declared and nothing here calls a member of it.
    /// </summary>
    [ComImport, Guid("489603D2-066E-496D-AAEF-732B0C4CA651")]
    public interface clsDocuments : __clsDocuments_Event
    {
    }

    /// <summary>
    /// The note types, as the purchase order hands them on.
    /// No class of it is declared and nothing here calls a member of it.
    /// </summary>
    [ComImport, Guid("90F96446-FAF2-4260-93FD-F63DE1E5334F")]
    public interface clsNoteTypes
    {
    }

    /// <summary>
    /// The system settings, as the purchase order hands them on.
    /// No class of it is declared and nothing here calls a member of it.
    /// </summary>
    [ComImport, Guid("9928C032-86E9-4203-AD6E-1C71CDC68E8C")]
    public interface clsSystemSettings
    {
    }

    /// <summary>
    /// Source (event) interfaces; their IIDs are the ones the event providers look up, and the DispIds
    /// follow the order of the events in the sink helpers.
    /// </summary>
    [ComImport, Guid("496ECDEA-1864-4FD3-A9FC-F709EEBF1556"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch), TypeLibType(4240)]
    public interface __clsTodos
    {
        [DispId(1), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void TodoChanged([In, MarshalAs(UnmanagedType.BStr)] string Key, [In, MarshalAs(UnmanagedType.BStr)] string Value);
    }

    [ComImport, Guid("B8D26092-B8C0-4BBC-B822-B0B23108139D"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch), TypeLibType(4240)]
    public interface __clsNotes
    {
        [DispId(1), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void NoteChanged([In, MarshalAs(UnmanagedType.BStr)] string Key, [In, MarshalAs(UnmanagedType.BStr)] string Value);
    }

    [ComImport, Guid("455E9D91-FFFE-4168-B0E4-644A01C196B7"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch), TypeLibType(4240)]
    public interface __clsPorderLines
    {
        [DispId(1), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void LineChanged([In, MarshalAs(UnmanagedType.BStr)] string Key, [In, MarshalAs(UnmanagedType.BStr)] string Value);
    }

    [ComImport, Guid("30E8A928-CAB2-4EE9-9DA5-55275D5EFDE6"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch), TypeLibType(4240)]
    public interface __clsDocuments
    {
        [DispId(1), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void Changed([In, MarshalAs(UnmanagedType.BStr)] string DocumentType, [In, MarshalAs(UnmanagedType.BStr)] string FieldName);
        [DispId(2), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void AddBefore([In, MarshalAs(UnmanagedType.BStr)] string DocumentType, [In, MarshalAs(UnmanagedType.BStr)] string JrnlType, [In, MarshalAs(UnmanagedType.BStr)] string Job, [In, MarshalAs(UnmanagedType.BStr)] string Cost, [In, MarshalAs(UnmanagedType.BStr)] string Description, [In, Out] ref bool Cancel);
        [DispId(3), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void Added([In, MarshalAs(UnmanagedType.BStr)] string DocumentType);
        [DispId(4), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void RemoveBefore([In, MarshalAs(UnmanagedType.BStr)] string DocumentType, [In, Out] ref bool Cancel);
        [DispId(5), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void Removed([In, MarshalAs(UnmanagedType.BStr)] string DocumentType);
    }

    [ComImport, Guid("EA0775F3-02B0-4BB5-B4D3-2A8146B42EEF"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch), TypeLibType(4240)]
    public interface __clsPorder
    {
        [DispId(1), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void NoteAdded([In, MarshalAs(UnmanagedType.BStr)] string NoteID);
        [DispId(2), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void NoteChanged([In, MarshalAs(UnmanagedType.BStr)] string OldNoteID, [In, MarshalAs(UnmanagedType.BStr)] string NewNoteID);
        [DispId(3), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void NoteRemoveBefore([In, MarshalAs(UnmanagedType.BStr)] string NoteID, [In, Out] ref bool Cancel);
        [DispId(4), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void NoteRemoved([In, MarshalAs(UnmanagedType.BStr)] string NoteID);
        [DispId(5), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void EmailLogAdded([In, MarshalAs(UnmanagedType.BStr)] string EmailLogID);
        [DispId(6), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void XMLConsumed();
        [DispId(7), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void NewOrderBefore([In, MarshalAs(UnmanagedType.BStr)] string SupplierID, [In] eumBrarerixPurchseSupplierType SupplierType, [In, Out] ref bool Cancel);
        [DispId(8), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void NewOrderCompleted([In, MarshalAs(UnmanagedType.BStr)] string SupplierID, [In] eumBrarerixPurchseSupplierType SupplierType);
        [DispId(9), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void ValidateJournal([In] short lType, [In, Out] ref bool OutVal);
        [DispId(10), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void PurchaseOrderChanged([In, MarshalAs(UnmanagedType.BStr)] string OldPurchaseOrderID);
        [DispId(11), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void SearchSOHValidateSQL([In, Out, MarshalAs(UnmanagedType.BStr)] ref string StockItemSQL);
        [DispId(12), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void SearchSOHValidateQty([In, Out, MarshalAs(UnmanagedType.Interface)] ref clsPorderLine clsPorderLine, [In, Out] ref double Qty);
        [DispId(13), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void PurchaseOrderLineAddBefore([In] short PurchaseOrderIID, [In, MarshalAs(UnmanagedType.BStr)] string StockItemID, [In, MarshalAs(UnmanagedType.BStr)] string WarehouseID, [In, MarshalAs(UnmanagedType.BStr)] string CareOfID, [In, Out] ref bool Cancel);
        [DispId(14), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void PurchaseOrderLineChanged([In, MarshalAs(UnmanagedType.BStr)] string PurchaseOrderLineID, [In, MarshalAs(UnmanagedType.BStr)] string OldPurchaseOrderLineID);
        [DispId(15), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void PurchaseOrderLineRemoved([In, MarshalAs(UnmanagedType.BStr)] string PurchaseOrderLineID);
        [DispId(16), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void PurchaseOrderLineAdded([In, MarshalAs(UnmanagedType.BStr)] string PurchaseOrderLineID, [In] bool AddedByImport);
        [DispId(17), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void PurchaseOrderInventoryAlreadyOnOrder([In, MarshalAs(UnmanagedType.BStr)] string StockItemID, [In, MarshalAs(UnmanagedType.BStr)] string WarehouseID, [In, MarshalAs(UnmanagedType.BStr)] string CareOfID, [In, Out] ref bool Cancel);
        [DispId(18), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void SearchSOHValidateSQLWH([In, Out, MarshalAs(UnmanagedType.BStr)] ref string StockItemSQL);
        [DispId(19), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void SearchSOHValidateQtyWH([In, Out, MarshalAs(UnmanagedType.Interface)] ref clsPorderLine clsPorderLine, [In, Out] ref double Qty);
        [DispId(20), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void CommitRequested([In, Out] ref bool Cancel);
        [DispId(21), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void CloseOrderRequested([In, Out] ref bool Cancel);
        [DispId(22), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void UncloseOrderRequested([In, Out] ref bool Cancel);
        [DispId(23), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void ReadBefore([In] eumBrarerixPurchseOrderReadModes ReadMode, [In, MarshalAs(UnmanagedType.BStr)] string PurchaseOrderID, [In, Out] ref bool Cancel);
        [DispId(24), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void ReadCompleted();
        [DispId(25), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void SaveBefore([In] short lType, [In, Out] ref bool Cancel);
        [DispId(26), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void SaveFinalBefore([In] short lType, [In, Out] ref bool Cancel);
        [DispId(27), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void SaveCompleted();
        [DispId(28), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void WhouseTransferCommitBefore([In, Out, MarshalAs(UnmanagedType.Struct)] ref object ParameterJrnl, [In, Out] ref bool CreditHOWarehouseRequired);
        [DispId(29), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void TodoFilterChanged();
        [DispId(30), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void PurchaseOrderCopyBefore([In, Out] ref bool Cancel);
        [DispId(31), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void PurchaseOrderCopyCompleted();
        [DispId(32), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void CustomSettingChanged([In, MarshalAs(UnmanagedType.BStr)] string Setting, [In, MarshalAs(UnmanagedType.BStr)] string SettingValue);
        [DispId(33), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void DocumentAddBefore([In, MarshalAs(UnmanagedType.BStr)] string DocSource, [In, MarshalAs(UnmanagedType.BStr)] string DocType, [In, MarshalAs(UnmanagedType.BStr)] string FilePathSource, [In, MarshalAs(UnmanagedType.BStr)] string Description, [In, MarshalAs(UnmanagedType.BStr)] string Imported_Path, [In, Out] ref bool Cancel);
        [DispId(34), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void DocumentAdded([In, MarshalAs(UnmanagedType.BStr)] string DocumentID);
        [DispId(35), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void DocumentChanged([In, MarshalAs(UnmanagedType.BStr)] string OldDocumentID, [In, MarshalAs(UnmanagedType.BStr)] string DocumentID);
        [DispId(36), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void DocumentRemoveBefore([In, MarshalAs(UnmanagedType.BStr)] string DocumentID, [In, Out] ref bool Cancel);
        [DispId(37), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void DocumentRemoved([In, MarshalAs(UnmanagedType.BStr)] string DocumentID);
        [DispId(38), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        void NoteAddBefore([In, MarshalAs(UnmanagedType.BStr)] string LinkDescription, [In, MarshalAs(UnmanagedType.BStr)] string UserID, [In, MarshalAs(UnmanagedType.BStr)] string Text, [In] bool Private, [In] DateTime DateTime, [In, MarshalAs(UnmanagedType.BStr)] string NoteType, [In, Out] ref bool cancel);
    }

    [ComVisible(false)]
    public delegate void __clsTodos_TodoChangedEventHandler([In, MarshalAs(UnmanagedType.BStr)] string Key, [In, MarshalAs(UnmanagedType.BStr)] string Value);

    [ComVisible(false)]
    public delegate void __clsNotes_NoteChangedEventHandler([In, MarshalAs(UnmanagedType.BStr)] string Key, [In, MarshalAs(UnmanagedType.BStr)] string Value);

    [ComVisible(false)]
    public delegate void __clsPorderLines_LineChangedEventHandler([In, MarshalAs(UnmanagedType.BStr)] string Key, [In, MarshalAs(UnmanagedType.BStr)] string Value);

    [ComVisible(false)]
    public delegate void __clsDocuments_ChangedEventHandler([In, MarshalAs(UnmanagedType.BStr)] string DocumentType, [In, MarshalAs(UnmanagedType.BStr)] string FieldName);

    [ComVisible(false)]
    public delegate void __clsDocuments_AddBeforeEventHandler([In, MarshalAs(UnmanagedType.BStr)] string DocumentType, [In, MarshalAs(UnmanagedType.BStr)] string JrnlType, [In, MarshalAs(UnmanagedType.BStr)] string Job, [In, MarshalAs(UnmanagedType.BStr)] string Cost, [In, MarshalAs(UnmanagedType.BStr)] string Description, [In, Out] ref bool Cancel);

    [ComVisible(false)]
    public delegate void __clsDocuments_AddedEventHandler([In, MarshalAs(UnmanagedType.BStr)] string DocumentType);

    [ComVisible(false)]
    public delegate void __clsDocuments_RemoveBeforeEventHandler([In, MarshalAs(UnmanagedType.BStr)] string DocumentType, [In, Out] ref bool Cancel);

    [ComVisible(false)]
    public delegate void __clsDocuments_RemovedEventHandler([In, MarshalAs(UnmanagedType.BStr)] string DocumentType);

    [ComVisible(false)]
    public delegate void __clsPorder_NoteAddedEventHandler([In, MarshalAs(UnmanagedType.BStr)] string NoteID);

    [ComVisible(false)]
    public delegate void __clsPorder_NoteChangedEventHandler([In, MarshalAs(UnmanagedType.BStr)] string OldNoteID, [In, MarshalAs(UnmanagedType.BStr)] string NewNoteID);

    [ComVisible(false)]
    public delegate void __clsPorder_NoteRemoveBeforeEventHandler([In, MarshalAs(UnmanagedType.BStr)] string NoteID, [In, Out] ref bool Cancel);

    [ComVisible(false)]
    public delegate void __clsPorder_NoteRemovedEventHandler([In, MarshalAs(UnmanagedType.BStr)] string NoteID);

    [ComVisible(false)]
    public delegate void __clsPorder_EmailLogAddedEventHandler([In, MarshalAs(UnmanagedType.BStr)] string EmailLogID);

    [ComVisible(false)]
    public delegate void __clsPorder_NewOrderBeforeEventHandler([In, MarshalAs(UnmanagedType.BStr)] string SupplierID, [In] eumBrarerixPurchseSupplierType SupplierType, [In, Out] ref bool Cancel);

    [ComVisible(false)]
    public delegate void __clsPorder_NewOrderCompletedEventHandler([In, MarshalAs(UnmanagedType.BStr)] string SupplierID, [In] eumBrarerixPurchseSupplierType SupplierType);

    [ComVisible(false)]
    public delegate void __clsPorder_PurchaseOrderChangedEventHandler([In, MarshalAs(UnmanagedType.BStr)] string OldPurchaseOrderID);

    [ComVisible(false)]
    public delegate void __clsPorder_SearchSOHValidateSQLEventHandler([In, Out, MarshalAs(UnmanagedType.BStr)] ref string StockItemSQL);

    [ComVisible(false)]
    public delegate void __clsPorder_SearchSOHValidateQtyEventHandler([In, Out, MarshalAs(UnmanagedType.Interface)] ref clsPorderLine clsPorderLine, [In, Out] ref double Qty);

    [ComVisible(false)]
    public delegate void __clsPorder_PurchaseOrderLineAddBeforeEventHandler([In] short PurchaseOrderIID, [In, MarshalAs(UnmanagedType.BStr)] string StockItemID, [In, MarshalAs(UnmanagedType.BStr)] string WarehouseID, [In, MarshalAs(UnmanagedType.BStr)] string CareOfID, [In, Out] ref bool Cancel);

    [ComVisible(false)]
    public delegate void __clsPorder_PurchaseOrderLineChangedEventHandler([In, MarshalAs(UnmanagedType.BStr)] string PurchaseOrderLineID, [In, MarshalAs(UnmanagedType.BStr)] string OldPurchaseOrderLineID);

    [ComVisible(false)]
    public delegate void __clsPorder_PurchaseOrderLineRemovedEventHandler([In, MarshalAs(UnmanagedType.BStr)] string PurchaseOrderLineID);

    [ComVisible(false)]
    public delegate void __clsPorder_PurchaseOrderLineAddedEventHandler([In, MarshalAs(UnmanagedType.BStr)] string PurchaseOrderLineID, [In] bool AddedByImport);

    [ComVisible(false)]
    public delegate void __clsPorder_PurchaseOrderInventoryAlreadyOnOrderEventHandler([In, MarshalAs(UnmanagedType.BStr)] string StockItemID, [In, MarshalAs(UnmanagedType.BStr)] string WarehouseID, [In, MarshalAs(UnmanagedType.BStr)] string CareOfID, [In, Out] ref bool Cancel);

    [ComVisible(false)]
    public delegate void __clsPorder_SearchSOHValidateSQLWHEventHandler([In, Out, MarshalAs(UnmanagedType.BStr)] ref string StockItemSQL);

    [ComVisible(false)]
    public delegate void __clsPorder_SearchSOHValidateQtyWHEventHandler([In, Out, MarshalAs(UnmanagedType.Interface)] ref clsPorderLine clsPorderLine, [In, Out] ref double Qty);

    [ComVisible(false)]
    public delegate void __clsPorder_CommitRequestedEventHandler([In, Out] ref bool Cancel);

    [ComVisible(false)]
    public delegate void __clsPorder_CloseOrderRequestedEventHandler([In, Out] ref bool Cancel);

    [ComVisible(false)]
    public delegate void __clsPorder_ReadBeforeEventHandler([In] eumBrarerixPurchseOrderReadModes ReadMode, [In, MarshalAs(UnmanagedType.BStr)] string PurchaseOrderID, [In, Out] ref bool Cancel);

    [ComVisible(false)]
    public delegate void __clsPorder_WhouseTransferCommitBeforeEventHandler([In, Out, MarshalAs(UnmanagedType.Struct)] ref object ParameterJrnl, [In, Out] ref bool CreditHOWarehouseRequired);

    [ComVisible(false)]
    public delegate void __clsPorder_CustomSettingChangedEventHandler([In, MarshalAs(UnmanagedType.BStr)] string Setting, [In, MarshalAs(UnmanagedType.BStr)] string SettingValue);

    [ComVisible(false)]
    public delegate void __clsPorder_DocumentAddBeforeEventHandler([In, MarshalAs(UnmanagedType.BStr)] string DocSource, [In, MarshalAs(UnmanagedType.BStr)] string DocType, [In, MarshalAs(UnmanagedType.BStr)] string FilePathSource, [In, MarshalAs(UnmanagedType.BStr)] string Description, [In, MarshalAs(UnmanagedType.BStr)] string Imported_Path, [In, Out] ref bool Cancel);

    [ComVisible(false)]
    public delegate void __clsPorder_DocumentAddedEventHandler([In, MarshalAs(UnmanagedType.BStr)] string DocumentID);

    [ComVisible(false)]
    public delegate void __clsPorder_DocumentChangedEventHandler([In, MarshalAs(UnmanagedType.BStr)] string OldDocumentID, [In, MarshalAs(UnmanagedType.BStr)] string DocumentID);

    [ComVisible(false)]
    public delegate void __clsPorder_DocumentRemoveBeforeEventHandler([In, MarshalAs(UnmanagedType.BStr)] string DocumentID, [In, Out] ref bool Cancel);

    [ComVisible(false)]
    public delegate void __clsPorder_DocumentRemovedEventHandler([In, MarshalAs(UnmanagedType.BStr)] string DocumentID);

    [ComVisible(false)]
    public delegate void __clsPorder_NoteAddBeforeEventHandler([In, MarshalAs(UnmanagedType.BStr)] string LinkDescription, [In, MarshalAs(UnmanagedType.BStr)] string UserID, [In, MarshalAs(UnmanagedType.BStr)] string Text, [In] bool Private, [In] DateTime DateTime, [In, MarshalAs(UnmanagedType.BStr)] string NoteType, [In, Out] ref bool cancel);

    /// <summary>
    /// Managed event interfaces; each event provider connects a handler to the component through a
    /// sink helper.
    /// </summary>
    [ComEventInterface(typeof(__clsCustomSetting), typeof(__clsCustomSetting_EventProvider)), TypeLibType(TypeLibTypeFlags.FHidden), ComVisible(false)]
    public interface __clsCustomSetting_Event
    {
        void add_CustomSettingChanged(__clsCustomSetting_CustomSettingChangedEventHandler handler);
        void remove_CustomSettingChanged(__clsCustomSetting_CustomSettingChangedEventHandler handler);
    }

    [ComEventInterface(typeof(__clsCustomSettings), typeof(__clsCustomSettings_EventProvider)), TypeLibType(TypeLibTypeFlags.FHidden), ComVisible(false)]
    public interface __clsCustomSettings_Event
    {
        void add_CustomSettingChanged(__clsCustomSettings_CustomSettingChangedEventHandler handler);
        void remove_CustomSettingChanged(__clsCustomSettings_CustomSettingChangedEventHandler handler);
    }

    [ComEventInterface(typeof(__clsDocument), typeof(__clsDocument_EventProvider)), TypeLibType(TypeLibTypeFlags.FHidden), ComVisible(false)]
    public interface __clsDocument_Event
    {
        void add_Changed(__clsDocument_ChangedEventHandler handler);
        void remove_Changed(__clsDocument_ChangedEventHandler handler);
    }

    [ComEventInterface(typeof(__clsDocuments), typeof(__clsDocuments_EventProvider)), TypeLibType(TypeLibTypeFlags.FHidden), ComVisible(false)]
    public interface __clsDocuments_Event
    {
        void add_Changed(__clsDocuments_ChangedEventHandler handler);
        void remove_Changed(__clsDocuments_ChangedEventHandler handler);
        void add_AddBefore(__clsDocuments_AddBeforeEventHandler handler);
        void remove_AddBefore(__clsDocuments_AddBeforeEventHandler handler);
        void add_Added(__clsDocuments_AddedEventHandler handler);
        void remove_Added(__clsDocuments_AddedEventHandler handler);
        void add_RemoveBefore(__clsDocuments_RemoveBeforeEventHandler handler);
        void remove_RemoveBefore(__clsDocuments_RemoveBeforeEventHandler handler);
        void add_Removed(__clsDocuments_RemovedEventHandler handler);
        void remove_Removed(__clsDocuments_RemovedEventHandler handler);
    }

    [ComEventInterface(typeof(__clsDocumentTypes), typeof(__clsDocumentTypes_EventProvider)), TypeLibType(TypeLibTypeFlags.FHidden), ComVisible(false)]
    public interface __clsDocumentTypes_Event
    {
        void add_DocumentTypesReadBefore(__clsDocumentTypes_DocumentTypesReadBeforeEventHandler handler);
        void remove_DocumentTypesReadBefore(__clsDocumentTypes_DocumentTypesReadBeforeEventHandler handler);
        void add_DocumentTypesReadCompleted(__clsDocumentTypes_DocumentTypesReadCompletedEventHandler handler);
        void remove_DocumentTypesReadCompleted(__clsDocumentTypes_DocumentTypesReadCompletedEventHandler handler);
        void add_DocumentTypeChanged(__clsDocumentTypes_DocumentTypeChangedEventHandler handler);
        void remove_DocumentTypeChanged(__clsDocumentTypes_DocumentTypeChangedEventHandler handler);
    }

    [ComEventInterface(typeof(__clsNotes), typeof(__clsNotes_EventProvider)), TypeLibType(TypeLibTypeFlags.FHidden), ComVisible(false)]
    public interface __clsNotes_Event
    {
        void add_NoteChanged(__clsNotes_NoteChangedEventHandler handler);
        void remove_NoteChanged(__clsNotes_NoteChangedEventHandler handler);
    }

    [ComEventInterface(typeof(__clsPorder), typeof(__clsPorder_EventProvider)), TypeLibType(TypeLibTypeFlags.FHidden), ComVisible(false)]
    public interface __clsPorder_Event
    {
        void add_NoteAdded(__clsPorder_NoteAddedEventHandler handler);
        void remove_NoteAdded(__clsPorder_NoteAddedEventHandler handler);
        void add_NoteChanged(__clsPorder_NoteChangedEventHandler handler);
        void remove_NoteChanged(__clsPorder_NoteChangedEventHandler handler);
        void add_NoteRemoveBefore(__clsPorder_NoteRemoveBeforeEventHandler handler);
        void remove_NoteRemoveBefore(__clsPorder_NoteRemoveBeforeEventHandler handler);
        void add_NoteRemoved(__clsPorder_NoteRemovedEventHandler handler);
        void remove_NoteRemoved(__clsPorder_NoteRemovedEventHandler handler);
        void add_EmailLogAdded(__clsPorder_EmailLogAddedEventHandler handler);
        void remove_EmailLogAdded(__clsPorder_EmailLogAddedEventHandler handler);
        void add_XMLConsumed(__clsPorder_XMLConsumedEventHandler handler);
        void remove_XMLConsumed(__clsPorder_XMLConsumedEventHandler handler);
        void add_NewOrderBefore(__clsPorder_NewOrderBeforeEventHandler handler);
        void remove_NewOrderBefore(__clsPorder_NewOrderBeforeEventHandler handler);
        void add_NewOrderCompleted(__clsPorder_NewOrderCompletedEventHandler handler);
        void remove_NewOrderCompleted(__clsPorder_NewOrderCompletedEventHandler handler);
        void add_ValidateJournal(__clsPorder_ValidateJournalEventHandler handler);
        void remove_ValidateJournal(__clsPorder_ValidateJournalEventHandler handler);
        void add_PurchaseOrderChanged(__clsPorder_PurchaseOrderChangedEventHandler handler);
        void remove_PurchaseOrderChanged(__clsPorder_PurchaseOrderChangedEventHandler handler);
        void add_SearchSOHValidateSQL(__clsPorder_SearchSOHValidateSQLEventHandler handler);
        void remove_SearchSOHValidateSQL(__clsPorder_SearchSOHValidateSQLEventHandler handler);
        void add_SearchSOHValidateQty(__clsPorder_SearchSOHValidateQtyEventHandler handler);
        void remove_SearchSOHValidateQty(__clsPorder_SearchSOHValidateQtyEventHandler handler);
        void add_PurchaseOrderLineAddBefore(__clsPorder_PurchaseOrderLineAddBeforeEventHandler handler);
        void remove_PurchaseOrderLineAddBefore(__clsPorder_PurchaseOrderLineAddBeforeEventHandler handler);
        void add_PurchaseOrderLineChanged(__clsPorder_PurchaseOrderLineChangedEventHandler handler);
        void remove_PurchaseOrderLineChanged(__clsPorder_PurchaseOrderLineChangedEventHandler handler);
        void add_PurchaseOrderLineRemoved(__clsPorder_PurchaseOrderLineRemovedEventHandler handler);
        void remove_PurchaseOrderLineRemoved(__clsPorder_PurchaseOrderLineRemovedEventHandler handler);
        void add_PurchaseOrderLineAdded(__clsPorder_PurchaseOrderLineAddedEventHandler handler);
        void remove_PurchaseOrderLineAdded(__clsPorder_PurchaseOrderLineAddedEventHandler handler);
        void add_PurchaseOrderInventoryAlreadyOnOrder(__clsPorder_PurchaseOrderInventoryAlreadyOnOrderEventHandler handler);
        void remove_PurchaseOrderInventoryAlreadyOnOrder(__clsPorder_PurchaseOrderInventoryAlreadyOnOrderEventHandler handler);
        void add_SearchSOHValidateSQLWH(__clsPorder_SearchSOHValidateSQLWHEventHandler handler);
        void remove_SearchSOHValidateSQLWH(__clsPorder_SearchSOHValidateSQLWHEventHandler handler);
        void add_SearchSOHValidateQtyWH(__clsPorder_SearchSOHValidateQtyWHEventHandler handler);
        void remove_SearchSOHValidateQtyWH(__clsPorder_SearchSOHValidateQtyWHEventHandler handler);
        void add_CommitRequested(__clsPorder_CommitRequestedEventHandler handler);
        void remove_CommitRequested(__clsPorder_CommitRequestedEventHandler handler);
        void add_CloseOrderRequested(__clsPorder_CloseOrderRequestedEventHandler handler);
        void remove_CloseOrderRequested(__clsPorder_CloseOrderRequestedEventHandler handler);
        void add_UncloseOrderRequested(__clsPorder_UncloseOrderRequestedEventHandler handler);
        void remove_UncloseOrderRequested(__clsPorder_UncloseOrderRequestedEventHandler handler);
        void add_ReadBefore(__clsPorder_ReadBeforeEventHandler handler);
        void remove_ReadBefore(__clsPorder_ReadBeforeEventHandler handler);
        void add_ReadCompleted(__clsPorder_ReadCompletedEventHandler handler);
        void remove_ReadCompleted(__clsPorder_ReadCompletedEventHandler handler);
        void add_SaveBefore(__clsPorder_SaveBeforeEventHandler handler);
        void remove_SaveBefore(__clsPorder_SaveBeforeEventHandler handler);
        void add_SaveFinalBefore(__clsPorder_SaveFinalBeforeEventHandler handler);
        void remove_SaveFinalBefore(__clsPorder_SaveFinalBeforeEventHandler handler);
        void add_SaveCompleted(__clsPorder_SaveCompletedEventHandler handler);
        void remove_SaveCompleted(__clsPorder_SaveCompletedEventHandler handler);
        void add_WhouseTransferCommitBefore(__clsPorder_WhouseTransferCommitBeforeEventHandler handler);
        void remove_WhouseTransferCommitBefore(__clsPorder_WhouseTransferCommitBeforeEventHandler handler);
        void add_TodoFilterChanged(__clsPorder_TodoFilterChangedEventHandler handler);
        void remove_TodoFilterChanged(__clsPorder_TodoFilterChangedEventHandler handler);
        void add_PurchaseOrderCopyBefore(__clsPorder_PurchaseOrderCopyBeforeEventHandler handler);
        void remove_PurchaseOrderCopyBefore(__clsPorder_PurchaseOrderCopyBeforeEventHandler handler);
        void add_PurchaseOrderCopyCompleted(__clsPorder_PurchaseOrderCopyCompletedEventHandler handler);
        void remove_PurchaseOrderCopyCompleted(__clsPorder_PurchaseOrderCopyCompletedEventHandler handler);
        void add_CustomSettingChanged(__clsPorder_CustomSettingChangedEventHandler handler);
        void remove_CustomSettingChanged(__clsPorder_CustomSettingChangedEventHandler handler);
        void add_DocumentAddBefore(__clsPorder_DocumentAddBeforeEventHandler handler);
        void remove_DocumentAddBefore(__clsPorder_DocumentAddBeforeEventHandler handler);
        void add_DocumentAdded(__clsPorder_DocumentAddedEventHandler handler);
        void remove_DocumentAdded(__clsPorder_DocumentAddedEventHandler handler);
        void add_DocumentChanged(__clsPorder_DocumentChangedEventHandler handler);
        void remove_DocumentChanged(__clsPorder_DocumentChangedEventHandler handler);
        void add_DocumentRemoveBefore(__clsPorder_DocumentRemoveBeforeEventHandler handler);
        void remove_DocumentRemoveBefore(__clsPorder_DocumentRemoveBeforeEventHandler handler);
        void add_DocumentRemoved(__clsPorder_DocumentRemovedEventHandler handler);
        void remove_DocumentRemoved(__clsPorder_DocumentRemovedEventHandler handler);
        void add_NoteAddBefore(__clsPorder_NoteAddBeforeEventHandler handler);
        void remove_NoteAddBefore(__clsPorder_NoteAddBeforeEventHandler handler);
    }

    [ComEventInterface(typeof(__clsPorderLines), typeof(__clsPorderLines_EventProvider)), TypeLibType(TypeLibTypeFlags.FHidden), ComVisible(false)]
    public interface __clsPorderLines_Event
    {
        void add_LineChanged(__clsPorderLines_LineChangedEventHandler handler);
        void remove_LineChanged(__clsPorderLines_LineChangedEventHandler handler);
    }

    [ComEventInterface(typeof(__clsTodos), typeof(__clsTodos_EventProvider)), TypeLibType(TypeLibTypeFlags.FHidden), ComVisible(false)]
    public interface __clsTodos_Event
    {
        void add_TodoChanged(__clsTodos_TodoChangedEventHandler handler);
        void remove_TodoChanged(__clsTodos_TodoChangedEventHandler handler);
    }

#pragma warning disable CS0465 // plain methods that Dispose calls by name, not destructors
    internal sealed partial class __clsCustomSetting_EventProvider
    {
        /// <summary>
        /// The cleanup that Dispose runs: unadvises every sink still attached and releases the
        /// connection point.
        /// </summary>
        private void Finalize()
        {
            lock (this)
            {
                if (this.m_ConnectionPoint == null)
                {
                    return;
                }
                foreach (__clsCustomSetting_SinkHelper helper in this.m_aEventSinkHelpers)
                {
                    this.m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                }
                Marshal.ReleaseComObject(this.m_ConnectionPoint);
                this.m_ConnectionPoint = null;
                this.m_aEventSinkHelpers = null;
            }
        }
    }

    internal sealed partial class __clsCustomSettings_EventProvider
    {
        private void Finalize()
        {
            lock (this)
            {
                if (this.m_ConnectionPoint == null)
                {
                    return;
                }
                foreach (__clsCustomSettings_SinkHelper helper in this.m_aEventSinkHelpers)
                {
                    this.m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                }
                Marshal.ReleaseComObject(this.m_ConnectionPoint);
                this.m_ConnectionPoint = null;
                this.m_aEventSinkHelpers = null;
            }
        }
    }

    internal sealed partial class __clsDocumentTypes_EventProvider
    {
        private void Finalize()
        {
            lock (this)
            {
                if (this.m_ConnectionPoint == null)
                {
                    return;
                }
                foreach (__clsDocumentTypes_SinkHelper helper in this.m_aEventSinkHelpers)
                {
                    this.m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                }
                Marshal.ReleaseComObject(this.m_ConnectionPoint);
                this.m_ConnectionPoint = null;
                this.m_aEventSinkHelpers = null;
            }
        }
    }

    internal sealed partial class __clsNotes_EventProvider
    {
        private void Finalize()
        {
            lock (this)
            {
                if (this.m_ConnectionPoint == null)
                {
                    return;
                }
                foreach (__clsNotes_SinkHelper helper in this.m_aEventSinkHelpers)
                {
                    this.m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                }
                Marshal.ReleaseComObject(this.m_ConnectionPoint);
                this.m_ConnectionPoint = null;
                this.m_aEventSinkHelpers = null;
            }
        }
    }

    internal sealed partial class __clsPorder_EventProvider
    {
        private void Finalize()
        {
            lock (this)
            {
                if (this.m_ConnectionPoint == null)
                {
                    return;
                }
                foreach (__clsPorder_SinkHelper helper in this.m_aEventSinkHelpers)
                {
                    this.m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                }
                Marshal.ReleaseComObject(this.m_ConnectionPoint);
                this.m_ConnectionPoint = null;
                this.m_aEventSinkHelpers = null;
            }
        }
    }

    internal sealed partial class __clsPorderLines_EventProvider
    {
        private void Finalize()
        {
            lock (this)
            {
                if (this.m_ConnectionPoint == null)
                {
                    return;
                }
                foreach (__clsPorderLines_SinkHelper helper in this.m_aEventSinkHelpers)
                {
                    this.m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                }
                Marshal.ReleaseComObject(this.m_ConnectionPoint);
                this.m_ConnectionPoint = null;
                this.m_aEventSinkHelpers = null;
            }
        }
    }

    internal sealed partial class __clsTodos_EventProvider
    {
        private void Finalize()
        {
            lock (this)
            {
                if (this.m_ConnectionPoint == null)
                {
                    return;
                }
                foreach (__clsTodos_SinkHelper helper in this.m_aEventSinkHelpers)
                {
                    this.m_ConnectionPoint.Unadvise(helper.m_dwCookie);
                }
                Marshal.ReleaseComObject(this.m_ConnectionPoint);
                this.m_ConnectionPoint = null;
                this.m_aEventSinkHelpers = null;
            }
        }
    }

#pragma warning restore CS0465
}
