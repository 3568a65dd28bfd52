/*
 * Receives purchase-order callbacks through the __clsPorder interface and passes each one on to a
 * matching public delegate field. Each method checks whether its own field is null: if it is, the
 * call returns without doing anything, and if not, the delegate is invoked with the same arguments
 * in the same order. Parameters passed by ref, such as Cancel flags, SQL text, quantities and
 * journal objects, go to the handler as the caller's own variables. Whatever a handler writes into
 * them is what the caller sees when the method returns. The internal constructor leaves every
 * delegate null and the cookie at zero, so a new helper forwards nothing until code in the same
 * assembly assigns fields.
 */
namespace BralaZo
{
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    /// <summary>
    /// FHidden marks the type as hidden in a type library, and ClassInterfaceType.None stops COM
    /// from getting a generated class interface, so COM clients reach this object only through the
    /// interfaces it implements, here __clsPorder.
    /// </summary>
    [TypeLibType(TypeLibTypeFlags.FHidden), ClassInterface(ClassInterfaceType.None)]
    public sealed class __clsPorder_SinkHelper : __clsPorder
    {
        /// <summary>
        /// Each field has one handler slot for one callback, and the fields are public so the
        /// owning code can assign them directly. A field can hold a combined multicast delegate,
        /// and then every handler in it runs in turn when the event fires. Setting a field back to
        /// null stops forwarding for that callback only; the others are not affected.
        /// </summary>
        public __clsPorder_NoteAddedEventHandler m_NoteAddedDelegate;
        public __clsPorder_NoteChangedEventHandler m_NoteChangedDelegate;
        public __clsPorder_NoteRemoveBeforeEventHandler m_NoteRemoveBeforeDelegate;
        public __clsPorder_NoteRemovedEventHandler m_NoteRemovedDelegate;
        public __clsPorder_EmailLogAddedEventHandler m_EmailLogAddedDelegate;
        public __clsPorder_XMLConsumedEventHandler m_XMLConsumedDelegate;
        public __clsPorder_NewOrderBeforeEventHandler m_NewOrderBeforeDelegate;
        public __clsPorder_NewOrderCompletedEventHandler m_NewOrderCompletedDelegate;
        public __clsPorder_ValidateJournalEventHandler m_ValidateJournalDelegate;
        public __clsPorder_PurchaseOrderChangedEventHandler m_PurchaseOrderChangedDelegate;
        public __clsPorder_SearchSOHValidateSQLEventHandler m_SearchSOHValidateSQLDelegate;
        public __clsPorder_SearchSOHValidateQtyEventHandler m_SearchSOHValidateQtyDelegate;
        public __clsPorder_PurchaseOrderLineAddBeforeEventHandler m_PurchaseOrderLineAddBeforeDelegate;
        public __clsPorder_PurchaseOrderLineChangedEventHandler m_PurchaseOrderLineChangedDelegate;
        public __clsPorder_PurchaseOrderLineRemovedEventHandler m_PurchaseOrderLineRemovedDelegate;
        public __clsPorder_PurchaseOrderLineAddedEventHandler m_PurchaseOrderLineAddedDelegate;
        public __clsPorder_PurchaseOrderInventoryAlreadyOnOrderEventHandler m_PurchaseOrderInventoryAlreadyOnOrderDelegate;
        public __clsPorder_SearchSOHValidateSQLWHEventHandler m_SearchSOHValidateSQLWHDelegate;
        public __clsPorder_SearchSOHValidateQtyWHEventHandler m_SearchSOHValidateQtyWHDelegate;
        public __clsPorder_CommitRequestedEventHandler m_CommitRequestedDelegate;
        public __clsPorder_CloseOrderRequestedEventHandler m_CloseOrderRequestedDelegate;
        public __clsPorder_UncloseOrderRequestedEventHandler m_UncloseOrderRequestedDelegate;
        public __clsPorder_ReadBeforeEventHandler m_ReadBeforeDelegate;
        public __clsPorder_ReadCompletedEventHandler m_ReadCompletedDelegate;
        public __clsPorder_SaveBeforeEventHandler m_SaveBeforeDelegate;
        public __clsPorder_SaveFinalBeforeEventHandler m_SaveFinalBeforeDelegate;
        public __clsPorder_SaveCompletedEventHandler m_SaveCompletedDelegate;
        public __clsPorder_WhouseTransferCommitBeforeEventHandler m_WhouseTransferCommitBeforeDelegate;
        public __clsPorder_TodoFilterChangedEventHandler m_TodoFilterChangedDelegate;
        public __clsPorder_PurchaseOrderCopyBeforeEventHandler m_PurchaseOrderCopyBeforeDelegate;
        public __clsPorder_PurchaseOrderCopyCompletedEventHandler m_PurchaseOrderCopyCompletedDelegate;
        public __clsPorder_CustomSettingChangedEventHandler m_CustomSettingChangedDelegate;
        public __clsPorder_DocumentAddBeforeEventHandler m_DocumentAddBeforeDelegate;
        public __clsPorder_DocumentAddedEventHandler m_DocumentAddedDelegate;
        public __clsPorder_DocumentChangedEventHandler m_DocumentChangedDelegate;
        public __clsPorder_DocumentRemoveBeforeEventHandler m_DocumentRemoveBeforeDelegate;
        public __clsPorder_DocumentRemovedEventHandler m_DocumentRemovedDelegate;
        public __clsPorder_NoteAddBeforeEventHandler m_NoteAddBeforeDelegate;
        /// <summary>
        /// Plain integer kept with the sink; the constructor sets it to 0.
        /// </summary>
        public int m_dwCookie;

        /// <summary>
        /// Shows the pattern that every method below follows: test the field, and invoke it only
        /// when it is set. An exception thrown by a handler is not caught here and goes back to
        /// whoever raised the callback.
        /// </summary>
        public void NoteAdded(string NoteID)
        {
            if (this.m_NoteAddedDelegate != null)
            {
                this.m_NoteAddedDelegate(NoteID);
            }
        }

        /// <summary>
        /// The old note ID comes first and the new one second, and both are passed on in that
        /// order.
        /// </summary>
        public void NoteChanged(string OldNoteID, string NewNoteID)
        {
            if (this.m_NoteChangedDelegate != null)
            {
                this.m_NoteChangedDelegate(OldNoteID, NewNoteID);
            }
        }

        /// <summary>
        /// Cancel is the caller's own variable. A handler that sets it to true tells the caller to
        /// stop the removal. With no handler, Cancel keeps the value the caller passed in. For
        /// example, if false goes in and the field is null, false comes back.
        /// </summary>
        public void NoteRemoveBefore(string NoteID, ref bool Cancel)
        {
            if (this.m_NoteRemoveBeforeDelegate != null)
            {
                this.m_NoteRemoveBeforeDelegate(NoteID, ref Cancel);
            }
        }

        public void NoteRemoved(string NoteID)
        {
            if (this.m_NoteRemovedDelegate != null)
            {
                this.m_NoteRemovedDelegate(NoteID);
            }
        }

        public void EmailLogAdded(string EmailLogID)
        {
            if (this.m_EmailLogAddedDelegate != null)
            {
                this.m_EmailLogAddedDelegate(EmailLogID);
            }
        }

        /// <summary>
        /// Has no arguments, so a handler learns only that the event happened.
        /// </summary>
        public void XMLConsumed()
        {
            if (this.m_XMLConsumedDelegate != null)
            {
                this.m_XMLConsumedDelegate();
            }
        }

        /// <summary>
        /// The handler gets the supplier and its type before the order is created, and it can veto
        /// the order through Cancel.
        /// </summary>
        public void NewOrderBefore(string SupplierID, eumBrarerixPurchseSupplierType SupplierType, ref bool Cancel)
        {
            if (this.m_NewOrderBeforeDelegate != null)
            {
                this.m_NewOrderBeforeDelegate(SupplierID, SupplierType, ref Cancel);
            }
        }

        public void NewOrderCompleted(string SupplierID, eumBrarerixPurchseSupplierType SupplierType)
        {
            if (this.m_NewOrderCompletedDelegate != null)
            {
                this.m_NewOrderCompletedDelegate(SupplierID, SupplierType);
            }
        }

        /// <summary>
        /// OutVal is both input and output. When no handler is assigned it comes back unchanged, so
        /// the caller's starting value acts as the default answer.
        /// </summary>
        public void ValidateJournal(short lType, ref bool OutVal)
        {
            if (this.m_ValidateJournalDelegate != null)
            {
                this.m_ValidateJournalDelegate(lType, ref OutVal);
            }
        }

        public void PurchaseOrderChanged(string OldPurchaseOrderID)
        {
            if (this.m_PurchaseOrderChangedDelegate != null)
            {
                this.m_PurchaseOrderChangedDelegate(OldPurchaseOrderID);
            }
        }

        /// <summary>
        /// Because the string is passed by ref, a handler can replace the whole SQL text, not just
        /// read it. With no handler, the caller's original string is returned as it was.
        /// </summary>
        public void SearchSOHValidateSQL(ref string StockItemSQL)
        {
            if (this.m_SearchSOHValidateSQLDelegate != null)
            {
                this.m_SearchSOHValidateSQLDelegate(ref StockItemSQL);
            }
        }

        /// <summary>
        /// Both the line reference and the quantity are passed by ref. A handler can therefore
        /// change Qty, and it can also point the caller's variable at a different clsPorderLine
        /// object.
        /// </summary>
        public void SearchSOHValidateQty(ref clsPorderLine clsPorderLine, ref double Qty)
        {
            if (this.m_SearchSOHValidateQtyDelegate != null)
            {
                this.m_SearchSOHValidateQtyDelegate(ref clsPorderLine, ref Qty);
            }
        }

        /// <summary>
        /// The short order identifier and the three string keys are passed by value, so only Cancel
        /// can carry a decision back.
        /// </summary>
        public void PurchaseOrderLineAddBefore(short PurchaseOrderIID, string StockItemID, string WarehouseID, string CareOfID, ref bool Cancel)
        {
            if (this.m_PurchaseOrderLineAddBeforeDelegate != null)
            {
                this.m_PurchaseOrderLineAddBeforeDelegate(PurchaseOrderIID, StockItemID, WarehouseID, CareOfID, ref Cancel);
            }
        }

        /// <summary>
        /// The argument order here is new ID first and old ID second, which is the reverse of
        /// NoteChanged and DocumentChanged; any handler has to follow this order.
        /// </summary>
        public void PurchaseOrderLineChanged(string PurchaseOrderLineID, string OldPurchaseOrderLineID)
        {
            if (this.m_PurchaseOrderLineChangedDelegate != null)
            {
                this.m_PurchaseOrderLineChangedDelegate(PurchaseOrderLineID, OldPurchaseOrderLineID);
            }
        }

        public void PurchaseOrderLineRemoved(string PurchaseOrderLineID)
        {
            if (this.m_PurchaseOrderLineRemovedDelegate != null)
            {
                this.m_PurchaseOrderLineRemovedDelegate(PurchaseOrderLineID);
            }
        }

        /// <summary>
        /// AddedByImport lets the handler tell lines added by an import apart from other additions.
        /// </summary>
        public void PurchaseOrderLineAdded(string PurchaseOrderLineID, bool AddedByImport)
        {
            if (this.m_PurchaseOrderLineAddedDelegate != null)
            {
                this.m_PurchaseOrderLineAddedDelegate(PurchaseOrderLineID, AddedByImport);
            }
        }

        /// <summary>
        /// Passes the stock, warehouse and care-of keys so the handler can decide, through Cancel,
        /// whether to go on with inventory that is already on order.
        /// </summary>
        public void PurchaseOrderInventoryAlreadyOnOrder(string StockItemID, string WarehouseID, string CareOfID, ref bool Cancel)
        {
            if (this.m_PurchaseOrderInventoryAlreadyOnOrderDelegate != null)
            {
                this.m_PurchaseOrderInventoryAlreadyOnOrderDelegate(StockItemID, WarehouseID, CareOfID, ref Cancel);
            }
        }

        /// <summary>
        /// Has its own field, separate from SearchSOHValidateSQL, so a handler assigned to one of
        /// them is never called for the other.
        /// </summary>
        public void SearchSOHValidateSQLWH(ref string StockItemSQL)
        {
            if (this.m_SearchSOHValidateSQLWHDelegate != null)
            {
                this.m_SearchSOHValidateSQLWHDelegate(ref StockItemSQL);
            }
        }

        public void SearchSOHValidateQtyWH(ref clsPorderLine clsPorderLine, ref double Qty)
        {
            if (this.m_SearchSOHValidateQtyWHDelegate != null)
            {
                this.m_SearchSOHValidateQtyWHDelegate(ref clsPorderLine, ref Qty);
            }
        }

        /// <summary>
        /// When the field holds a multicast delegate, the handlers share the same ref Cancel and
        /// run one after another, so the last write wins. For example, if the first handler sets
        /// true and the second sets false, the caller gets false.
        /// </summary>
        public void CommitRequested(ref bool Cancel)
        {
            if (this.m_CommitRequestedDelegate != null)
            {
                this.m_CommitRequestedDelegate(ref Cancel);
            }
        }

        public void CloseOrderRequested(ref bool Cancel)
        {
            if (this.m_CloseOrderRequestedDelegate != null)
            {
                this.m_CloseOrderRequestedDelegate(ref Cancel);
            }
        }

        public void UncloseOrderRequested(ref bool Cancel)
        {
            if (this.m_UncloseOrderRequestedDelegate != null)
            {
                this.m_UncloseOrderRequestedDelegate(ref Cancel);
            }
        }

        /// <summary>
        /// ReadMode and the order ID go to the handler before the read, and Cancel can stop the
        /// read.
        /// </summary>
        public void ReadBefore(eumBrarerixPurchseOrderReadModes ReadMode, string PurchaseOrderID, ref bool Cancel)
        {
            if (this.m_ReadBeforeDelegate != null)
            {
                this.m_ReadBeforeDelegate(ReadMode, PurchaseOrderID, ref Cancel);
            }
        }

        public void ReadCompleted()
        {
            if (this.m_ReadCompletedDelegate != null)
            {
                this.m_ReadCompletedDelegate();
            }
        }

        /// <summary>
        /// SaveBefore and SaveFinalBefore have the same signature but separate fields. Assigning
        /// one does not hook the other, so a handler meant for both stages must be assigned to
        /// both.
        /// </summary>
        public void SaveBefore(short lType, ref bool Cancel)
        {
            if (this.m_SaveBeforeDelegate != null)
            {
                this.m_SaveBeforeDelegate(lType, ref Cancel);
            }
        }

        public void SaveFinalBefore(short lType, ref bool Cancel)
        {
            if (this.m_SaveFinalBeforeDelegate != null)
            {
                this.m_SaveFinalBeforeDelegate(lType, ref Cancel);
            }
        }

        public void SaveCompleted()
        {
            if (this.m_SaveCompletedDelegate != null)
            {
                this.m_SaveCompletedDelegate();
            }
        }

        /// <summary>
        /// The journal goes through as object by ref, so a handler may swap the object itself.
        /// CreditHOWarehouseRequired is also by ref, so its value after the call is whatever the
        /// last handler wrote, or its original value if no handler ran.
        /// </summary>
        public void WhouseTransferCommitBefore(ref object ParameterJrnl, ref bool CreditHOWarehouseRequired)
        {
            if (this.m_WhouseTransferCommitBeforeDelegate != null)
            {
                this.m_WhouseTransferCommitBeforeDelegate(ref ParameterJrnl, ref CreditHOWarehouseRequired);
            }
        }

        public void TodoFilterChanged()
        {
            if (this.m_TodoFilterChangedDelegate != null)
            {
                this.m_TodoFilterChangedDelegate();
            }
        }

        public void PurchaseOrderCopyBefore(ref bool Cancel)
        {
            if (this.m_PurchaseOrderCopyBeforeDelegate != null)
            {
                this.m_PurchaseOrderCopyBeforeDelegate(ref Cancel);
            }
        }

        public void PurchaseOrderCopyCompleted()
        {
            if (this.m_PurchaseOrderCopyCompletedDelegate != null)
            {
                this.m_PurchaseOrderCopyCompletedDelegate();
            }
        }

        /// <summary>
        /// Passes the setting name and its new value as they arrive. There is no return channel.
        /// </summary>
        public void CustomSettingChanged(string Setting, string SettingValue)
        {
            if (this.m_CustomSettingChangedDelegate != null)
            {
                this.m_CustomSettingChangedDelegate(Setting, SettingValue);
            }
        }

        /// <summary>
        /// All five document details are read-only for the handler. Cancel is the only way to
        /// refuse the addition.
        /// </summary>
        public void DocumentAddBefore(string DocSource, string DocType, string FilePathSource, string Description, string Imported_Path, ref bool Cancel)
        {
            if (this.m_DocumentAddBeforeDelegate != null)
            {
                this.m_DocumentAddBeforeDelegate(DocSource, DocType, FilePathSource, Description, Imported_Path, ref Cancel);
            }
        }

        public void DocumentAdded(string DocumentID)
        {
            if (this.m_DocumentAddedDelegate != null)
            {
                this.m_DocumentAddedDelegate(DocumentID);
            }
        }

        /// <summary>
        /// The old document ID comes first and the current one second.
        /// </summary>
        public void DocumentChanged(string OldDocumentID, string DocumentID)
        {
            if (this.m_DocumentChangedDelegate != null)
            {
                this.m_DocumentChangedDelegate(OldDocumentID, DocumentID);
            }
        }

        /// <summary>
        /// Same veto pattern as NoteRemoveBefore: the caller checks Cancel after this returns.
        /// </summary>
        public void DocumentRemoveBefore(string DocumentID, ref bool Cancel)
        {
            if (this.m_DocumentRemoveBeforeDelegate != null)
            {
                this.m_DocumentRemoveBeforeDelegate(DocumentID, ref Cancel);
            }
        }

        public void DocumentRemoved(string DocumentID)
        {
            if (this.m_DocumentRemovedDelegate != null)
            {
                this.m_DocumentRemovedDelegate(DocumentID);
            }
        }

        /// <summary>
        /// The parameter named DateTime hides the type name inside this method, but the value is
        /// simply passed on. Here the veto flag is the lowercase cancel and it is still passed by
        /// ref.
        /// </summary>
        public void NoteAddBefore(string LinkDescription, string UserID, string Text, bool Private, DateTime DateTime, string NoteType, ref bool cancel)
        {
            if (this.m_NoteAddBeforeDelegate != null)
            {
                this.m_NoteAddBeforeDelegate(LinkDescription, UserID, Text, Private, DateTime, NoteType, ref cancel);
            }
        }

        /// <summary>
        /// Because the constructor is internal, only code in this assembly can create the helper
        /// and then assign its fields.
        /// </summary>
        internal __clsPorder_SinkHelper()
        {
            // Every field is reset here so that each callback is a no-op until a delegate is
            // assigned.
            this.m_dwCookie = 0;
            this.m_NoteAddedDelegate = null;
            this.m_NoteChangedDelegate = null;
            this.m_NoteRemoveBeforeDelegate = null;
            this.m_NoteRemovedDelegate = null;
            this.m_EmailLogAddedDelegate = null;
            this.m_XMLConsumedDelegate = null;
            this.m_NewOrderBeforeDelegate = null;
            this.m_NewOrderCompletedDelegate = null;
            this.m_ValidateJournalDelegate = null;
            this.m_PurchaseOrderChangedDelegate = null;
            this.m_SearchSOHValidateSQLDelegate = null;
            this.m_SearchSOHValidateQtyDelegate = null;
            this.m_PurchaseOrderLineAddBeforeDelegate = null;
            this.m_PurchaseOrderLineChangedDelegate = null;
            this.m_PurchaseOrderLineRemovedDelegate = null;
            this.m_PurchaseOrderLineAddedDelegate = null;
            this.m_PurchaseOrderInventoryAlreadyOnOrderDelegate = null;
            this.m_SearchSOHValidateSQLWHDelegate = null;
            this.m_SearchSOHValidateQtyWHDelegate = null;
            this.m_CommitRequestedDelegate = null;
            this.m_CloseOrderRequestedDelegate = null;
            this.m_UncloseOrderRequestedDelegate = null;
            this.m_ReadBeforeDelegate = null;
            this.m_ReadCompletedDelegate = null;
            this.m_SaveBeforeDelegate = null;
            this.m_SaveFinalBeforeDelegate = null;
            this.m_SaveCompletedDelegate = null;
            this.m_WhouseTransferCommitBeforeDelegate = null;
            this.m_TodoFilterChangedDelegate = null;
            this.m_PurchaseOrderCopyBeforeDelegate = null;
            this.m_PurchaseOrderCopyCompletedDelegate = null;
            this.m_CustomSettingChangedDelegate = null;
            this.m_DocumentAddBeforeDelegate = null;
            this.m_DocumentAddedDelegate = null;
            this.m_DocumentChangedDelegate = null;
            this.m_DocumentRemoveBeforeDelegate = null;
            this.m_DocumentRemovedDelegate = null;
            this.m_NoteAddBeforeDelegate = null;
        }
    }
}
