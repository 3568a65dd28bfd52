/*
 * Declares the managed side of COM import-queue components so .NET code can call them: one
 * dispatch interface for the queue collection, and two coclass wrappers, one for a single item and
 * one for the collection. Every method is extern with InternalCall, so none has a managed body and
 * the runtime routes each call to the COM object, matched by DispId. The collection class also
 * implements IEnumerable, so a foreach over it walks the COM enumerator. Both classes expose
 * events through the source interfaces named in ComSourceInterfaces.
 */
namespace ZenroDex
{
   using Microsoft.CSharp;
   using System;
   using System.Diagnostics;
   using System.Collections;
   using System.Collections.Generic;
   using System.Windows.Forms;
   using System.Runtime.CompilerServices;
   using System.Runtime.InteropServices;
   using System.ComponentModel.Design;
   
   /// <summary>
   /// Extends IEnumerable, and each member's DispId matches the same member on
   /// clsImportQueueItemsClass, so a late-bound call reaches the same member through either type.
   /// </summary>
   [ComImport()]
   [TypeLibType(((System.Int16)(4304)))]
   [Guid("ECE459EE-BD5F-4956-A226-1E9E7896E526")]
   public interface _clsImportQueueItems : System.Collections.IEnumerable
   {
      /// <summary>
      /// Both XML strings go to COM as in-only BSTRs, while NewKey is an in/out BSTR: the caller's
      /// string goes in, and whatever the COM side writes back replaces the local variable after
      /// return.
      /// </summary>
      [MethodImpl(MethodImplOptions.InternalCall)]
      [DispId(1610809359)]
      ZenroDex.ImportQueueItemsReturnCodes AddQueueItem([In] [MarshalAs(UnmanagedType.BStr)] string OriginalXML, [In] [MarshalAs(UnmanagedType.BStr)] string TransformedXML, [In, Out] [MarshalAs(UnmanagedType.BStr)] ref string NewKey);
      
      /// <summary>
      /// The object is sent as a VARIANT (UnmanagedType.Struct on object) by reference, so any
      /// boxed value can be passed, and the caller's variable may be replaced on return.
      /// </summary>
      [MethodImpl(MethodImplOptions.InternalCall)]
      [DispId(1610809360)]
      void Remove([In, Out] [MarshalAs(UnmanagedType.Struct)] ref object vntIndexKey);
      
      /// <summary>
      /// DispId -4 marks the standard COM enumerator member, and the custom marshaler turns the
      /// returned IEnumVARIANT into a .NET IEnumerator; the new modifier hides the inherited
      /// member, so a foreach over this interface binds here.
      /// </summary>
      [MethodImpl(MethodImplOptions.InternalCall)]
      [TypeLibFunc(((System.Int16)(64)))]
      [DispId(-4)]
      [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
      new System.Collections.IEnumerator GetEnumerator();
      
      [MethodImpl(MethodImplOptions.InternalCall)]
      [DispId(1610809362)]
      void Cleanup();
      
      /// <summary>
      /// SeedValue may be omitted, and ReadUnCommitted defaults to false; because it is passed by
      /// reference, the COM side can change the caller's flag.
      /// </summary>
      [MethodImpl(MethodImplOptions.InternalCall)]
      [DispId(1610809363)]
      ZenroDex.ImportQueueItemsReturnCodes ReadRecords([In] ZenroDex.ImportQueueItemsReadModes ReadMode, [In] ZenroDex.ImportQueueItemsSeedTypes SeedType, [In, Optional, MarshalAs(UnmanagedType.BStr)] string SeedValue, [In, Out, Optional, DefaultParameterValue(false)] ref bool ReadUnCommitted);
      
      [MethodImpl(MethodImplOptions.InternalCall)]
      [DispId(1610809364)]
      ZenroDex.ImportQueueItemsReturnCodes Setup();
      
      /// <summary>
      /// Both counters travel in and out by reference, so C# requires them to be assigned before
      /// the call, and the values the COM side writes are visible to the caller afterwards.
      /// </summary>
      [MethodImpl(MethodImplOptions.InternalCall)]
      [DispId(1610809367)]
      ZenroDex.ImportQueueItemsReturnCodes Process([In, Out] ref int ItemsSuccessfullyImported, [In, Out] ref int ItemsNotImported);
      
      /// <summary>
      /// Leaving out WriteHandle sends -1.
      /// </summary>
      [MethodImpl(MethodImplOptions.InternalCall)]
      [DispId(1610809369)]
      ZenroDex.ImportQueueItemReturnCodes SaveRecords([In] short WriteHandle = -1);
      
      [MethodImpl(MethodImplOptions.InternalCall)]
      [DispId(1610809370)]
      ZenroDex.ImportQueueItemsReturnCodes ProcessBatch([In, MarshalAs(UnmanagedType.BStr)] string BatchNo);
      
      /// <summary>
      /// FilterString is optional and can be left out entirely.
      /// </summary>
      [MethodImpl(MethodImplOptions.InternalCall)]
      [DispId(1610809371)]
      ZenroDex.ImportQueueItemsReturnCodes ProcessQueue([In, Optional, MarshalAs(UnmanagedType.BStr)] string FilterString);
   }
   
   /// <summary>
   /// Coclass wrapper for one queue item: constructing it creates the COM class identified by this
   /// GUID. It implements the item's interface and its event interface.
   /// </summary>
   [Guid("FF334AA5-F659-442C-B980-C513EFCC14E0")]
   [ComSourceInterfaces("ZenroDex.__clsImportQueueItem\0\0")]
   [ClassInterface(((System.Int16)(0)))]
   [TypeLibType(((System.Int16)(2)))]
   [ComImport()]
   public class clsImportQueueItemClass : _clsImportQueueItem, clsImportQueueItem, __clsImportQueueItem_Event
   {
      
      [MethodImpl(MethodImplOptions.InternalCall)]
      [DispId(1610809364)]
      public virtual extern void ClearError();
      
      [MethodImpl(MethodImplOptions.InternalCall)]
      [DispId(1610809365)]
      public virtual extern ZenroDex.ImportQueueItemReturnCodes Setup();
      
      /// <summary>
      /// BatchNo and ImportBatchID are in/out BSTRs, so values set by the COM side replace the
      /// caller's strings; leaving out WriteHandle sends -1.
      /// </summary>
      [MethodImpl(MethodImplOptions.InternalCall)]
      [DispId(1610809366)]
      public virtual extern ZenroDex.ImportQueueItemReturnCodes SaveRecord([In, Out, MarshalAs(UnmanagedType.BStr)] ref string BatchNo, [In, Out, MarshalAs(UnmanagedType.BStr)] ref string ImportBatchID, [In] short WriteHandle = -1);
      
      [MethodImpl(MethodImplOptions.InternalCall)]
      [DispId(1610809367)]
      public virtual extern ZenroDex.ImportQueueItemReturnCodes Clear();
      
      /// <summary>
      /// ConsumeXML and Process below share the same WriteHandle default of -1 when the argument is
      /// left out.
      /// </summary>
      [MethodImpl(MethodImplOptions.InternalCall)]
      [DispId(1610809368)]
      public virtual extern ZenroDex.ImportQueueItemReturnCodes ConsumeXML([In] short WriteHandle = -1);
      
      [MethodImpl(MethodImplOptions.InternalCall)]
      [DispId(1610809369)]
      public virtual extern ZenroDex.ImportQueueItemReturnCodes Process([In] short WriteHandle = -1);
      
      /// <summary>
      /// Both identifiers go to COM as in-only BSTRs, so nothing comes back through them; the
      /// outcome is reported only in the return code.
      /// </summary>
      [MethodImpl(MethodImplOptions.InternalCall)]
      [DispId(1610809371)]
      public virtual extern ZenroDex.ImportQueueItemReturnCodes ReadRecord([In, MarshalAs(UnmanagedType.BStr)] string ItemNo, [In, MarshalAs(UnmanagedType.BStr)] string BatchNo);
      
      /// <summary>
      /// Because the event is extern, adding or removing a handler goes through the COM source
      /// interface rather than a managed delegate field.
      /// </summary>
      public virtual extern event __clsImportQueueItem_ImportQueueItemSaveCompletedEventHandler ImportQueueItemSaveCompleted;
      
      public virtual extern event __clsImportQueueItem_ImportQueueItemProcessCompletedEventHandler ImportQueueItemProcessCompleted;
   }
   
   /// <summary>
   /// Coclass wrapper for the queue collection. It also lists IEnumerable directly, so a foreach
   /// over a variable of this class type binds to its GetEnumerator.
   /// </summary>
   [Guid("4EEE2AB1-4671-419B-8B73-2D28E0268D7C")]
   [ComSourceInterfaces("ZenroDex.__clsImportQueueItems\0\0")]
   [ClassInterface(((System.Int16)(0)))]
   [TypeLibType(((System.Int16)(2)))]
   [ComImport()]
   public class clsImportQueueItemsClass : _clsImportQueueItems, clsImportQueueItems, __clsImportQueueItems_Event, System.Collections.IEnumerable
   {
      
      [MethodImpl(MethodImplOptions.InternalCall)]
      [DispId(1610809359)]
      public virtual extern ZenroDex.ImportQueueItemsReturnCodes AddQueueItem([In, MarshalAs(UnmanagedType.BStr)] string OriginalXML, [In, MarshalAs(UnmanagedType.BStr)] string TransformedXML, [In, Out, MarshalAs(UnmanagedType.BStr)] ref string NewKey);
      
      [MethodImpl(MethodImplOptions.InternalCall)]
      [DispId(1610809360)]
      public virtual extern void Remove([In, Out, MarshalAs(UnmanagedType.Struct)] ref object vntIndexKey);
      
      /// <summary>
      /// Has the same enumeration contract as the interface: DispId -4, with the IEnumVARIANT
      /// result converted to an IEnumerator.
      /// </summary>
      [MethodImpl(MethodImplOptions.InternalCall)]
      [TypeLibFunc(((System.Int16)(64)))]
      [DispId(-4)]
      [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
      public virtual extern System.Collections.IEnumerator GetEnumerator();
      
      [MethodImpl(MethodImplOptions.InternalCall)]
      [DispId(1610809362)]
      public virtual extern void Cleanup();
      
      [MethodImpl(MethodImplOptions.InternalCall)]
      [DispId(1610809363)]
      public virtual extern ZenroDex.ImportQueueItemsReturnCodes ReadRecords([In] ZenroDex.ImportQueueItemsReadModes ReadMode, [In] ZenroDex.ImportQueueItemsSeedTypes SeedType, [In, Optional, MarshalAs(UnmanagedType.BStr)] string SeedValue, [In, Out, Optional, DefaultParameterValue(false)] ref bool ReadUnCommitted);
      
      [MethodImpl(MethodImplOptions.InternalCall)]
      [DispId(1610809364)]
      public virtual extern ZenroDex.ImportQueueItemsReturnCodes Setup();
      
      [MethodImpl(MethodImplOptions.InternalCall)]
      [DispId(1610809367)]
      public virtual extern ZenroDex.ImportQueueItemsReturnCodes Process([In, Out] ref int ItemsSuccessfullyImported, [In, Out] ref int ItemsNotImported);
      
      [MethodImpl(MethodImplOptions.InternalCall)]
      [DispId(1610809369)]
      public virtual extern ZenroDex.ImportQueueItemReturnCodes SaveRecords([In] short WriteHandle = -1);
      
      [MethodImpl(MethodImplOptions.InternalCall)]
      [DispId(1610809370)]
      public virtual extern ZenroDex.ImportQueueItemsReturnCodes ProcessBatch([In, MarshalAs(UnmanagedType.BStr)] string BatchNo);
      
      [MethodImpl(MethodImplOptions.InternalCall)]
      [DispId(1610809371)]
      public virtual extern ZenroDex.ImportQueueItemsReturnCodes ProcessQueue([In, Optional, MarshalAs(UnmanagedType.BStr)] string FilterString);
      
      /// <summary>
      /// These four events come from the __clsImportQueueItems source interface; handlers added
      /// here are attached through COM event sinks and are not stored in this class.
      /// </summary>
      public virtual extern event __clsImportQueueItems_ImportQueueItemProcessCompletedEventHandler ImportQueueItemProcessCompleted;
      
      public virtual extern event __clsImportQueueItems_ImportQueueItemsReadCompletedEventHandler ImportQueueItemsReadCompleted;
      
      public virtual extern event __clsImportQueueItems_ImportQueueItemsReadBeforeEventHandler ImportQueueItemsReadBefore;
      
      public virtual extern event __clsImportQueueItems_ImportQueueItemsSaveCompletedEventHandler ImportQueueItemsSaveCompleted;
   }
}
