/*
 * Lets managed code call an unmanaged COM object through this interface, with no managed
 * implementation behind it. Each property accessor and method maps to a slot of the unmanaged
 * interface, and to a DispId for late-bound IDispatch calls. There is no InterfaceType attribute,
 * so the interface is treated as dual: early-bound calls go by slot position, and declaration
 * order must match the COM layout exactly. Text crosses as BSTR, collaborator objects as interface
 * pointers and object-typed values as VARIANTs, and the Read methods hand data back by filling
 * [In][Out] ref arguments. Results come back as bool or enumBralaZoReturnCodes, and any failing
 * HRESULT, including from void methods, reaches the caller as an exception.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
namespace BralaZo
{
	/// <summary>
	/// When a COM object is cast to this type, the runtime passes this Guid to QueryInterface, so
	/// it must match the unmanaged interface ID exactly. ComImport means no managed class
	/// implements the interface and every call is forwarded to the COM object. FHidden only flags
	/// the interface as hidden for type-library browsers and does not change how calls are
	/// dispatched.
	/// </summary>
	[Guid("AE18AC89-712D-4DA2-A5A6-A06E5EF25957")]
	[TypeLibType(TypeLibTypeFlags.FHidden)]
	[ComImport]
	public interface clsPorder___v0
	{
		/// <summary>
		/// The property-level DispId must equal the one on both accessors. Late-bound callers use
		/// this single id for both the get and the put, and IDispatch tells them apart by invoke
		/// kind rather than by separate ids.
		/// </summary>
		[DispId(1073938432)]
		EvreVel.StdFunctions JournalSet
		{
			// InternalCall marks the accessor as having no managed body; the runtime routes it to
			// the COM object. Each accessor counts as its own slot, so a get/set pair takes two
			// consecutive positions in declaration order.
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1073938432)]
			[return: MarshalAs(UnmanagedType.Interface)]
			get;
			// With [In] the value flows only into the COM object. UnmanagedType.Interface passes
			// it as an interface pointer, so assigning null sends a null pointer.
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1073938432)]
			[param: In]
			[param: MarshalAs(UnmanagedType.Interface)]
			set;
		}

		/// <summary>
		/// This collaborator property follows the same pattern as JournalSet: read-write,
		/// interface-pointer marshaling, one DispId on the property and both accessors. Only its
		/// type and id differ.
		/// </summary>
		[DispId(1073938433)]
		clsReOrderMethods m_oReOrderMethods
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1073938433)]
			[return: MarshalAs(UnmanagedType.Interface)]
			get;
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1073938433)]
			[param: In]
			[param: MarshalAs(UnmanagedType.Interface)]
			set;
		}

		[DispId(1073938486)]
		BrarerixCommonLib.stdFunctions CommonLib
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1073938486)]
			[return: MarshalAs(UnmanagedType.Interface)]
			get;
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1073938486)]
			[param: In]
			[param: MarshalAs(UnmanagedType.Interface)]
			set;
		}

		[DispId(1073938487)]
		BrarerixLib.StdFunctions JLib
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1073938487)]
			[return: MarshalAs(UnmanagedType.Interface)]
			get;
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1073938487)]
			[param: In]
			[param: MarshalAs(UnmanagedType.Interface)]
			set;
		}

		[DispId(1073938488)]
		ZalnoVik.clsSysProfile SystemProfile
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1073938488)]
			[return: MarshalAs(UnmanagedType.Interface)]
			get;
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1073938488)]
			[param: In]
			[param: MarshalAs(UnmanagedType.Interface)]
			set;
		}

		[DispId(1073938525)]
		clsEmailLogs EmailLogs
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1073938525)]
			[return: MarshalAs(UnmanagedType.Interface)]
			get;
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1073938525)]
			[param: In]
			[param: MarshalAs(UnmanagedType.Interface)]
			set;
		}

		/// <summary>
		/// VBA.Collection is itself a COM interface, so the collection crosses as an interface
		/// pointer. Its items come back as objects (VARIANTs) rather than typed elements, so
		/// callers must cast each item they read.
		/// </summary>
		[DispId(1073938530)]
		VBA.Collection WorkflowStepCollection
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1073938530)]
			[return: MarshalAs(UnmanagedType.Interface)]
			get;
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1073938530)]
			[param: In]
			[param: MarshalAs(UnmanagedType.Interface)]
			set;
		}

		/// <summary>
		/// From here many members expose only a get accessor, so C# callers can read them through
		/// this interface but not assign them. A BStr return is converted to a managed string, and
		/// the marshaller frees the returned BSTR.
		/// </summary>
		[DispId(1745027155)]
		string ErrorModule
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027155)]
			[return: MarshalAs(UnmanagedType.BStr)]
			get;
		}

		/// <summary>
		/// bool members use the default COM marshaling, VARIANT_BOOL, in which true crosses as -1
		/// and false as 0. Any nonzero value coming back is read as true.
		/// </summary>
		[DispId(1745027154)]
		bool Reading
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027154)]
			get;
		}

		/// <summary>
		/// Enum-typed members cross as their underlying integer. A value the COM side returns that
		/// matches no declared member still arrives unchanged, so a switch on it needs a default
		/// branch.
		/// </summary>
		[DispId(1745027153)]
		PurchaseOrderCommitTypes POCommitType
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027153)]
			get;
		}

		[DispId(1745027152)]
		clsNotes Notes
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027152)]
			[return: MarshalAs(UnmanagedType.Interface)]
			get;
		}

		[DispId(1745027151)]
		clsTodos Todos
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027151)]
			[return: MarshalAs(UnmanagedType.Interface)]
			get;
		}

		[DispId(1745027150)]
		clsNoteTypes NoteTypes
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027150)]
			[return: MarshalAs(UnmanagedType.Interface)]
			get;
		}

		[DispId(1745027149)]
		clsDocuments Documents
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027149)]
			[return: MarshalAs(UnmanagedType.Interface)]
			get;
		}

		[DispId(1745027148)]
		clsDocumentTypes DocumentTypes
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027148)]
			[return: MarshalAs(UnmanagedType.Interface)]
			get;
		}

		[DispId(1745027147)]
		clsSystemSettings SystemSettings
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027147)]
			[return: MarshalAs(UnmanagedType.Interface)]
			get;
		}

		[DispId(1745027146)]
		clsCustomSettings CustomSettings
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027146)]
			[return: MarshalAs(UnmanagedType.Interface)]
			get;
		}

		[DispId(1745027145)]
		clsShippingAddress ShippingAddress
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027145)]
			[return: MarshalAs(UnmanagedType.Interface)]
			get;
		}

		[DispId(1745027144)]
		TodoFilters TodoFilter
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027144)]
			get;
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027144)]
			[param: In]
			set;
		}

		/// <summary>
		/// String setters marked BStr accept null, which crosses as a null BSTR. Callers must not
		/// assume the COM side turns a null into anything else.
		/// </summary>
		[DispId(1745027143)]
		string Reference
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027143)]
			[return: MarshalAs(UnmanagedType.BStr)]
			get;
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027143)]
			[param: In]
			[param: MarshalAs(UnmanagedType.BStr)]
			set;
		}

		[DispId(1745027142)]
		string WorkFlowID
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027142)]
			[return: MarshalAs(UnmanagedType.BStr)]
			get;
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027142)]
			[param: In]
			[param: MarshalAs(UnmanagedType.BStr)]
			set;
		}

		[DispId(1745027141)]
		string WorkflowName
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027141)]
			[return: MarshalAs(UnmanagedType.BStr)]
			get;
		}

		[DispId(1745027140)]
		string WorkflowDescription
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027140)]
			[return: MarshalAs(UnmanagedType.BStr)]
			get;
		}

		[DispId(1745027139)]
		bool AllowOrderUnitsOverride
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027139)]
			get;
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027139)]
			[param: In]
			set;
		}

		/// <summary>
		/// Both keys are typed object and marshalled as VARIANTs, so the COM side sees the variant
		/// type of whatever the caller passes. arg is an object array passed by reference as a
		/// SAFEARRAY of VARIANTs, and after the call the variable may hold a different array. The
		/// method sits between properties because slot order follows declaration order, and moving
		/// it would shift every later slot.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809428)]
		bool RunReOrderStoredProc([In][MarshalAs(UnmanagedType.Struct)] object iStoredProcKey, [In][MarshalAs(UnmanagedType.Struct)] object sLineKey, [In][Out] ref object[] arg);

		[DispId(1745027137)]
		bool AllowNonPhysicalItems
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027137)]
			get;
		}

		[DispId(1745027136)]
		clsSalesOrderLines SalesOrderLines
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027136)]
			[return: MarshalAs(UnmanagedType.Interface)]
			get;
		}

		[DispId(1745027135)]
		string CentralWarehouseID
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027135)]
			[return: MarshalAs(UnmanagedType.BStr)]
			get;
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027135)]
			[param: In]
			[param: MarshalAs(UnmanagedType.BStr)]
			set;
		}

		[DispId(1745027134)]
		bool ChangeFlag
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027134)]
			get;
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027134)]
			[param: In]
			set;
		}

		[DispId(1745027133)]
		bool UseInTransit
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027133)]
			get;
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027133)]
			[param: In]
			set;
		}

		[DispId(1745027132)]
		string InTransitWarehouseID
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027132)]
			[return: MarshalAs(UnmanagedType.BStr)]
			get;
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027132)]
			[param: In]
			[param: MarshalAs(UnmanagedType.BStr)]
			set;
		}

		[DispId(1745027131)]
		string InTransitWarehouseName
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027131)]
			[return: MarshalAs(UnmanagedType.BStr)]
			get;
		}

		/// <summary>
		/// Money and rate values such as this are 8-byte doubles, so decimal fractions are
		/// approximated. For example, 0.1 + 0.2 does not equal 0.3 exactly, so compare with a
		/// tolerance or round first instead of testing exact equality.
		/// </summary>
		[DispId(1745027130)]
		double MinPOValue
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027130)]
			get;
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027130)]
			[param: In]
			set;
		}

		[DispId(1745027129)]
		double MaxPOValue
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027129)]
			get;
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027129)]
			[param: In]
			set;
		}

		[DispId(1745027128)]
		bool SupressEvents
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027128)]
			get;
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027128)]
			[param: In]
			set;
		}

		[DispId(1745027127)]
		bool GLOverride
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027127)]
			get;
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027127)]
			[param: In]
			set;
		}

		[DispId(1745027126)]
		double TotalFx
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027126)]
			get;
		}

		/// <summary>
		/// short is a 16-bit signed value, range -32768 to 32767, on both sides of the call.
		/// </summary>
		[DispId(1745027125)]
		short MoneyDecimals
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027125)]
			get;
		}

		[DispId(1745027124)]
		short FXDecimalPlaces
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027124)]
			get;
		}

		[DispId(1745027123)]
		string CurrencyID
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027123)]
			[return: MarshalAs(UnmanagedType.BStr)]
			get;
		}

		[DispId(1745027122)]
		string FxDescription
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027122)]
			[return: MarshalAs(UnmanagedType.BStr)]
			get;
		}

		[DispId(1745027121)]
		bool ReadingRecord
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027121)]
			get;
		}

		[DispId(1745027120)]
		bool MultiBackToBack
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027120)]
			get;
		}

		[DispId(1745027119)]
		short ScrollStartCol
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027119)]
			get;
		}

		[DispId(1745027118)]
		string JobCostCodeSQL
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027118)]
			[return: MarshalAs(UnmanagedType.BStr)]
			get;
		}

		[DispId(1745027117)]
		bool PostJobCostToGL
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027117)]
			get;
		}

		[DispId(1745027116)]
		string FilterString
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027116)]
			[return: MarshalAs(UnmanagedType.BStr)]
			get;
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027116)]
			[param: In]
			[param: MarshalAs(UnmanagedType.BStr)]
			set;
		}

		[DispId(1745027115)]
		bool EndOfRecord
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027115)]
			get;
		}

		[DispId(1745027114)]
		double FxRate
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027114)]
			get;
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027114)]
			[param: In]
			set;
		}

		/// <summary>
		/// MonthIn and TaxIndex take 16-bit values. Casting an int above the range wraps before the
		/// value reaches the COM object: unchecked (short)32768 becomes -32768.
		/// </summary>
		[DispId(1745027113)]
		short MonthIn
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027113)]
			get;
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027113)]
			[param: In]
			set;
		}

		[DispId(1745027112)]
		short TaxIndex
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027112)]
			get;
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027112)]
			[param: In]
			set;
		}

		/// <summary>
		/// The setter sends the enum as its integer, so a cast from an unvalidated number reaches
		/// the COM object as it is.
		/// </summary>
		[DispId(1745027111)]
		eumBrarerixPurchseOrderTaxOverRide TaxOverRide
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027111)]
			get;
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027111)]
			[param: In]
			set;
		}

		/// <summary>
		/// The signature returns only a success flag and has no out parameter, so nothing besides
		/// the flag comes back from this call directly.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809429)]
		bool FindOrderLine([In][MarshalAs(UnmanagedType.BStr)] string sLineKey);

		[DispId(1745027110)]
		double TotalNet
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027110)]
			get;
		}

		[DispId(1745027109)]
		double TotalGross
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027109)]
			get;
		}

		[DispId(1745027108)]
		string UserName
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027108)]
			[return: MarshalAs(UnmanagedType.BStr)]
			get;
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027108)]
			[param: In]
			[param: MarshalAs(UnmanagedType.BStr)]
			set;
		}

		[DispId(1745027107)]
		BrarerixTaxSystemRates.TaxRate TaxRate
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027107)]
			[return: MarshalAs(UnmanagedType.Interface)]
			get;
		}

		[DispId(1745027106)]
		clsPorderLines OrderLines
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027106)]
			[return: MarshalAs(UnmanagedType.Interface)]
			get;
		}

		[DispId(1745027105)]
		BrarerixTaxSystemRates.TaxRateCollection GstRates
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027105)]
			[return: MarshalAs(UnmanagedType.Interface)]
			get;
		}

		[DispId(1745027104)]
		clsPackSlips PackSlips
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027104)]
			[return: MarshalAs(UnmanagedType.Interface)]
			get;
		}

		[DispId(1745027103)]
		string WareHouseName
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027103)]
			[return: MarshalAs(UnmanagedType.BStr)]
			get;
		}

		[DispId(1745027102)]
		bool GLActive
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027102)]
			get;
		}

		[DispId(1745027101)]
		bool ValidateABN
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027101)]
			get;
		}

		[DispId(1745027100)]
		bool UseGST
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027100)]
			get;
		}

		/// <summary>
		/// WarehouseID is declared as a raw get_/set_ method pair instead of a property because its
		/// setter takes the value by reference, which a C# property setter cannot do. SpecialName
		/// marks the pair as accessors, and both share one DispId, so C# callers invoke them as
		/// ordinary methods.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall)]
		[SpecialName]
		[DispId(1745027099)]
		[return: MarshalAs(UnmanagedType.BStr)]
		string get_WarehouseID();

		/// <summary>
		/// The argument is [In][Out] ref, so the caller must pass a variable, not a literal or a
		/// property, and that variable may hold a different string after the call.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall)]
		[SpecialName]
		[DispId(1745027099)]
		void set_WarehouseID([In][Out][MarshalAs(UnmanagedType.BStr)] ref string p0);

		[DispId(1745027098)]
		string CreditorName
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027098)]
			[return: MarshalAs(UnmanagedType.BStr)]
			get;
		}

		[DispId(1745027097)]
		string CreditorEmail
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027097)]
			[return: MarshalAs(UnmanagedType.BStr)]
			get;
		}

		[DispId(1745027096)]
		string OrderTypeInvDetails
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027096)]
			[return: MarshalAs(UnmanagedType.BStr)]
			get;
		}

		[DispId(1745027095)]
		string OrderTypeInvID
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027095)]
			[return: MarshalAs(UnmanagedType.BStr)]
			get;
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027095)]
			[param: In]
			[param: MarshalAs(UnmanagedType.BStr)]
			set;
		}

		[DispId(1745027094)]
		eumBrarerixPurchseOrderStatus OrderStatus
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027094)]
			get;
		}

		[DispId(1745027093)]
		double TaxTotal
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027093)]
			get;
		}

		[DispId(1745027092)]
		string OrderedBy
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027092)]
			[return: MarshalAs(UnmanagedType.BStr)]
			get;
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027092)]
			[param: In]
			[param: MarshalAs(UnmanagedType.BStr)]
			set;
		}

		/// <summary>
		/// DateTime crosses COM as an OLE Automation DATE, a double counting days, so values
		/// round-trip with limited sub-second precision. DateTime.Kind is not preserved.
		/// </summary>
		[DispId(1745027090)]
		DateTime LastSavedDateTime
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027090)]
			get;
		}

		/// <summary>
		/// This follows the same by-reference setter pattern as WarehouseID, but for an interface
		/// pointer: read with get_Database() and write with set_Database(ref db).
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall)]
		[SpecialName]
		[DispId(1745027089)]
		[return: MarshalAs(UnmanagedType.Interface)]
		BraviVan.database get_Database();

		/// <summary>
		/// Because the pointer is passed by reference in both directions, the caller's variable may
		/// refer to a different object, or to null, when the call returns. Check it before reusing
		/// it.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall)]
		[SpecialName]
		[DispId(1745027089)]
		void set_Database([In][Out][MarshalAs(UnmanagedType.Interface)] ref BraviVan.database p0);

		[DispId(1745027087)]
		string OrderNo
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027087)]
			[return: MarshalAs(UnmanagedType.BStr)]
			get;
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027087)]
			[param: In]
			[param: MarshalAs(UnmanagedType.BStr)]
			set;
		}

		[DispId(1745027086)]
		string OrderID
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027086)]
			[return: MarshalAs(UnmanagedType.BStr)]
			get;
		}

		[DispId(1745027085)]
		string CreditorNo
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027085)]
			[return: MarshalAs(UnmanagedType.BStr)]
			get;
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027085)]
			[param: In]
			[param: MarshalAs(UnmanagedType.BStr)]
			set;
		}

		[DispId(1745027084)]
		string Attention
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027084)]
			[return: MarshalAs(UnmanagedType.BStr)]
			get;
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027084)]
			[param: In]
			[param: MarshalAs(UnmanagedType.BStr)]
			set;
		}

		[DispId(1745027083)]
		string ContactBy
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027083)]
			[return: MarshalAs(UnmanagedType.BStr)]
			get;
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027083)]
			[param: In]
			[param: MarshalAs(UnmanagedType.BStr)]
			set;
		}

		[DispId(1745027082)]
		DateTime OrderDate
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027082)]
			get;
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027082)]
			[param: In]
			set;
		}

		[DispId(1745027081)]
		DateTime LastModified
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027081)]
			get;
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027081)]
			[param: In]
			set;
		}

		[DispId(1745027080)]
		string ErrorMessage
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027080)]
			[return: MarshalAs(UnmanagedType.BStr)]
			get;
		}

		[DispId(1745027079)]
		bool PrintWhenCommit
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027079)]
			get;
		}

		[DispId(1745027078)]
		bool UseJobCosting
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027078)]
			get;
		}

		[DispId(1745027077)]
		bool UsesMultiB2BForcePlan
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027077)]
			get;
		}

		[DispId(1745027076)]
		bool TaxRateLock
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027076)]
			get;
		}

		[DispId(1745027075)]
		bool UsesFX
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027075)]
			get;
		}

		[DispId(1745027074)]
		short OrderSupplierType
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027074)]
			get;
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027074)]
			[param: In]
			set;
		}

		[DispId(1745027073)]
		eumBrarerixPurchseOrderType OrderType
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027073)]
			get;
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027073)]
			[param: In]
			set;
		}

		[DispId(1745027072)]
		string CreditorID
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027072)]
			[return: MarshalAs(UnmanagedType.BStr)]
			get;
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027072)]
			[param: In]
			[param: MarshalAs(UnmanagedType.BStr)]
			set;
		}

		/// <summary>
		/// RemoveLine and ChangeInventoryItem address a line by string key. The Add methods below
		/// hand their new key back as an object in NewKey, so that value needs converting before it
		/// can be passed to these string parameters.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809431)]
		bool RemoveLine([In][MarshalAs(UnmanagedType.BStr)] string sLineKey);

		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809432)]
		bool ChangeInventoryItem([In][MarshalAs(UnmanagedType.BStr)] string LineKey, [In][MarshalAs(UnmanagedType.BStr)] string NewInventoryID);

		/// <summary>
		/// NewKey is an in/out VARIANT: the caller passes a variable, its incoming value is sent
		/// too, and the key is read from it afterwards. LineNumber defaults to -1, so
		/// AddNonInventoryItem("P1", ref key) sends LineNumber -1.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809433)]
		enumBralaZoReturnCodes AddNonInventoryItem([In][MarshalAs(UnmanagedType.BStr)] string PartNo, [In][Out][MarshalAs(UnmanagedType.Struct)] ref object NewKey, [In] int LineNumber = -1);

		/// <summary>
		/// The optionals here use [Optional] with DefaultParameterValue instead of C# default
		/// syntax; callers see the same -1 default for LineNumber. Because this is a COM interface,
		/// C# lets callers omit the ref InvoiceLineID argument. In that case a temporary holding
		/// the declared default is passed, and anything written back to it is discarded.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809434)]
		enumBralaZoReturnCodes AddInventoryItem([In][MarshalAs(UnmanagedType.BStr)] string InventoryID, [In][Out][MarshalAs(UnmanagedType.Struct)] ref object NewKey, [In][Optional][DefaultParameterValue(-1)] int LineNumber, [In][Optional][Out][DefaultParameterValue("")][MarshalAs(UnmanagedType.BStr)] ref string InvoiceLineID);

		/// <summary>
		/// Like the other Add methods, this returns enumBralaZoReturnCodes rather than the bool
		/// that RemoveLine returns. Callers must compare the result against an enum value instead
		/// of treating it as a true/false flag.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809435)]
		enumBralaZoReturnCodes AddComment([In][MarshalAs(UnmanagedType.BStr)] string CommentText, [In][Out][MarshalAs(UnmanagedType.Struct)] ref object NewKey, [In] int LineNumber = -1);

		/// <summary>
		/// All three trailing parameters have defaults, so ReadOrder(mode) sends the declared
		/// SeedValue, sSortBy and IgnoreOrderType values. Use named arguments to override one of
		/// them without restating the others.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809436)]
		bool ReadOrder([In] eumBrarerixPurchseOrderReadModes ReadMode, [In][MarshalAs(UnmanagedType.BStr)] string SeedValue = "", [In][MarshalAs(UnmanagedType.BStr)] string sSortBy = "PO_Main.OrderNo", [In] bool IgnoreOrderType = false);

		/// <summary>
		/// NewOrderType is an eumBrarerixPurchseSupplierType, a different enum from the
		/// eumBrarerixPurchseOrderType of the OrderType property. Values of one are not accepted
		/// where the other is expected without an explicit cast.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809437)]
		bool NewOrder([In][MarshalAs(UnmanagedType.BStr)] string sCreditorID, [In] eumBrarerixPurchseSupplierType NewOrderType);

		/// <summary>
		/// When omitted, WriteHandle is sent as -1. MoveToWorkflowStep below declares the same
		/// optional short with the same default.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809438)]
		bool SaveOrder([In] short WriteHandle = -1);

		/// <summary>
		/// The return value and the Exists ref argument are two separate results, and the signature
		/// alone does not tie one to the other. IN_Creditor_RecID also comes back by reference, so
		/// pass a variable for it.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809443)]
		bool ThisSupplierExistsForThisPart([In][MarshalAs(UnmanagedType.BStr)] string CreditorID, [In][MarshalAs(UnmanagedType.BStr)] string InventoryID, [In][MarshalAs(UnmanagedType.BStr)] string IN_Region_RecID, [In][Out] ref bool Exists, [In][Out][MarshalAs(UnmanagedType.BStr)] ref string IN_Creditor_RecID);

		/// <summary>
		/// CloseOrder, UncloseOrder and CleanUp return void, so no status value comes back from
		/// them. A failure on the COM side reaches the caller only as a COMException raised from an
		/// error HRESULT.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809446)]
		void CloseOrder();

		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809447)]
		void UncloseOrder();

		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809455)]
		void CleanUp();

		/// <summary>
		/// Every detail comes back through [In][Out] ref arguments, so the caller must declare a
		/// variable for each one, and its starting value is sent along too. The trailing
		/// SupplierID, Cubic and Weight are [Optional] and, because this is a COM interface, may be
		/// omitted.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809456)]
		bool ReadInventoryItem([In][MarshalAs(UnmanagedType.BStr)] string InventoryID, [In][Out][MarshalAs(UnmanagedType.BStr)] ref string PartNo, [In][Out][MarshalAs(UnmanagedType.BStr)] ref string Description, [In][Out] ref short DecimalPlaces, [In][Out] ref bool PhysicalItem, [In][Out][MarshalAs(UnmanagedType.BStr)] ref string ClassificationID, [In][Out][MarshalAs(UnmanagedType.BStr)] ref string ClassDescription, [In][Out][MarshalAs(UnmanagedType.BStr)] ref string GSTInwardsID, [In][Out] ref double GSTInwardsRate, [In][Out][MarshalAs(UnmanagedType.BStr)] ref string GSTInwardsDescription, [In][Out] ref double LastCost, [In][Out] ref short InventoryStatus, [In][Out][MarshalAs(UnmanagedType.BStr)] ref string Units, [In][Out][MarshalAs(UnmanagedType.BStr)] ref string IN_Creditor_RecID, [In][Out][MarshalAs(UnmanagedType.BStr)] ref string CreditorPartNo, [In][Out][MarshalAs(UnmanagedType.BStr)] ref string IN_SupplierWarehouse_RecID, [In][Out] ref bool SupplierItem, [In][Out] ref double SupplierWarehouseMinOrderUnits, [In][Out] ref short SupplierWarehouseDeliveryDays, [In][Out] ref double SupplierWarehouseSuppliersCost, [In][Out] ref double SupplierWarehouseHomeSuppliersCost, [In][Out][Optional][MarshalAs(UnmanagedType.BStr)] ref string SupplierID, [In][Out][Optional] ref double Cubic, [In][Out][Optional] ref double Weight);

		/// <summary>
		/// InventoryID, LogicalID, MonthNo and MinOrderUnits are input only. The remaining doubles
		/// are in/out, so the quantities are read from the caller's variables after the call
		/// returns.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809457)]
		bool ReadStockLevels([In][MarshalAs(UnmanagedType.BStr)] string InventoryID, [In][MarshalAs(UnmanagedType.BStr)] string LogicalID, [In] short MonthNo, [In] double MinOrderUnits, [In][Out] ref double QuantityLeft, [In][Out] ref double QuantityMinSOH, [In][Out] ref double QuantitySafetyMin, [In][Out] ref double QuantitySafetyMax, [In][Out] ref double QuantityOnOrder, [In][Out] ref double QuantityOnBackOrder, [In][Out] ref double QuantityTotalBackOrder, [In][Out] ref double QuantityAllocated, [In][Out] ref double RecommendedReOrderQuantity);

		/// <summary>
		/// GetDefaultClass defaults to false. The three ref strings are sent as well as received,
		/// so any POClassID passed in also travels to the COM side.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809459)]
		bool ReadPOClassification([In][Out][MarshalAs(UnmanagedType.BStr)] ref string POClassID, [In][Out][MarshalAs(UnmanagedType.BStr)] ref string POClassDescription, [In][Out][MarshalAs(UnmanagedType.BStr)] ref string POClassLedgerID, [In] bool GetDefaultClass = false);

		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809460)]
		bool ReadServiceNo([In][MarshalAs(UnmanagedType.BStr)] string ServiceID, [In][Out][MarshalAs(UnmanagedType.BStr)] ref string ServiceNo);

		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809461)]
		bool IsItemOnOrder([In][MarshalAs(UnmanagedType.BStr)] string InventoryID);

		/// <summary>
		/// CandidateCurrencyDescription is an object (VARIANT), while the other text values are
		/// BSTR strings. Read it with a type check or Convert.ToString rather than a direct string
		/// cast, which throws if it arrives as DBNull.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809462)]
		bool ReadCreditor([In][Out][MarshalAs(UnmanagedType.BStr)] ref string CandidateCreditorID, [In][Out][MarshalAs(UnmanagedType.BStr)] ref string CandidateAccountNo, [In][Out][MarshalAs(UnmanagedType.BStr)] ref string CandidateName, [In][Out][MarshalAs(UnmanagedType.BStr)] ref string CandidateWorkflowID, [In][Out][MarshalAs(UnmanagedType.BStr)] ref string CandidateFax, [In][Out][MarshalAs(UnmanagedType.BStr)] ref string CandidateEmailAddress, [In][Out] ref bool CandidateUsesFX, [In][Out][MarshalAs(UnmanagedType.BStr)] ref string CandidateCurrencyID, [In][Out][MarshalAs(UnmanagedType.Struct)] ref object CandidateCurrencyDescription, [In][Out] ref short CandidateFXDecimals, [In][Out] ref double CandidateFXRate, [In][Out] ref double CandidateMinPOValue, [In][Out] ref double CandidateMaxPOValue);

		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809463)]
		bool ReadDefaultInTransitWarehouse([In][MarshalAs(UnmanagedType.BStr)] string CandidateLogicalID, [In][Out][MarshalAs(UnmanagedType.BStr)] ref string InTransitID, [In][Out][MarshalAs(UnmanagedType.BStr)] ref string InTransitDescription);

		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809464)]
		bool ReadWarehouse([In][MarshalAs(UnmanagedType.BStr)] string CandidateLogicalID, [In][Out][MarshalAs(UnmanagedType.BStr)] ref string CandidateLogicalDescription, [In][Out][MarshalAs(UnmanagedType.BStr)] ref string CandidatePhysicalDescription, [In][Out][MarshalAs(UnmanagedType.BStr)] ref string CandidateAddressLine1, [In][Out][MarshalAs(UnmanagedType.BStr)] ref string CandidateAddressLine2, [In][Out][MarshalAs(UnmanagedType.BStr)] ref string CandidateAddressLine3, [In][Out][MarshalAs(UnmanagedType.BStr)] ref string CandidateAddressLine4, [In][Out][MarshalAs(UnmanagedType.BStr)] ref string CandidatePostCode, [In][Out][MarshalAs(UnmanagedType.BStr)] ref string CandidatePhone, [In][Out][MarshalAs(UnmanagedType.BStr)] ref string CandidateFax);

		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809465)]
		bool ReadSupplierWarehouse([In][MarshalAs(UnmanagedType.BStr)] string SupplierWarehouseID, [In][Out][MarshalAs(UnmanagedType.BStr)] ref string SupplierWarehouseDescription, [In][Out] ref double OrderUnits, [In][Out] ref short DeliveryDays, [In][Out] ref double SuppliersCost);

		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809466)]
		bool ReadTaxRate([In][MarshalAs(UnmanagedType.BStr)] string TaxID, [In][Out][MarshalAs(UnmanagedType.BStr)] ref string TaxDescription, [In][Out] ref double TaxRate);

		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809467)]
		bool ReadB2BInvoiceDetails([In][MarshalAs(UnmanagedType.BStr)] string InvoiceID, [In][Out][MarshalAs(UnmanagedType.BStr)] ref string InvoiceNo, [In][Out][MarshalAs(UnmanagedType.BStr)] ref string DebtorAccountNo, [In][Out][MarshalAs(UnmanagedType.BStr)] ref string DebtorName);

		/// <summary>
		/// These readers take no arguments and return only a status code; no data comes back
		/// through parameters.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809475)]
		enumBralaZoReturnCodes ReadSystemSettings();

		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809476)]
		enumBralaZoReturnCodes ReadShippingAddress();

		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809477)]
		enumBralaZoReturnCodes ReadNoteTypes();

		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809481)]
		enumBralaZoReturnCodes ReadTodos();

		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809482)]
		enumBralaZoReturnCodes ReadNotes();

		/// <summary>
		/// ReminderDueDate is a DateTime, so it always crosses as an OLE DATE and is sent whatever
		/// ReminderFlag holds.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809483)]
		enumBralaZoReturnCodes AddNote([In][MarshalAs(UnmanagedType.BStr)] string NoteTypeKey, [In][MarshalAs(UnmanagedType.BStr)] string LastSavedByStaffID, [In][MarshalAs(UnmanagedType.BStr)] string NoteText, [In] bool ReminderFlag, [In] DateTime ReminderDueDate, [In][MarshalAs(UnmanagedType.BStr)] string ReminderStaffID);

		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809484)]
		enumBralaZoReturnCodes RemoveNote([In][MarshalAs(UnmanagedType.BStr)] string Key);

		/// <summary>
		/// StaffFName and StaffSName come back as VARIANT objects, unlike the optional BSTR email
		/// outputs. Handle null or DBNull before treating them as strings.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809485)]
		bool ReadStaff([In][MarshalAs(UnmanagedType.BStr)] string CandidateStaffID, [In][Out][MarshalAs(UnmanagedType.Struct)] ref object StaffFName, [In][Out][MarshalAs(UnmanagedType.Struct)] ref object StaffSName, [In][Out][Optional][MarshalAs(UnmanagedType.BStr)] ref string EmailAddress, [In][Out][Optional][MarshalAs(UnmanagedType.BStr)] ref string EmailDisplayName);

		/// <summary>
		/// POrderXML is an in/out VARIANT, so the result lands in the caller's variable as an
		/// object of whatever variant type the COM side sets. SaveToDisk and FullPath are
		/// [Optional] with no declared default, while both XSLT parameters carry explicit defaults.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809489)]
		enumBralaZoReturnCodes GenerateXML([In][Out][MarshalAs(UnmanagedType.Struct)] ref object POrderXML, [In][Optional] bool SaveToDisk, [In][Optional][MarshalAs(UnmanagedType.BStr)] string FullPath, [In][MarshalAs(UnmanagedType.BStr)] string XSLTFileName = "", [In][MarshalAs(UnmanagedType.BStr)] string XSLTString = "");

		/// <summary>
		/// GenerateXML hands its output back as an object, whereas this method takes a string. A
		/// value produced by one must be converted before the other accepts it.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809490)]
		enumBralaZoReturnCodes ConsumeXML([In][MarshalAs(UnmanagedType.BStr)] string XMLString);

		/// <summary>
		/// Eight required strings come before the two defaulted ones. With this many same-typed
		/// positional arguments, naming them guards against swapping EmailTo, From, CC or BCC.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809492)]
		void AddEmailLog([In][MarshalAs(UnmanagedType.BStr)] string Subject, [In][MarshalAs(UnmanagedType.BStr)] string EmailTo, [In][MarshalAs(UnmanagedType.BStr)] string From, [In][MarshalAs(UnmanagedType.BStr)] string CC, [In][MarshalAs(UnmanagedType.BStr)] string BCC, [In][MarshalAs(UnmanagedType.BStr)] string Attachments, [In][MarshalAs(UnmanagedType.BStr)] string FileID, [In][MarshalAs(UnmanagedType.BStr)] string Body, [In][MarshalAs(UnmanagedType.BStr)] string EmailMessageID = "", [In] bool RequestReadReceipt = false);

		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809494)]
		bool ReadWorkflow([In][Out][MarshalAs(UnmanagedType.BStr)] ref string CandidateWorkflowID, [In][Out][MarshalAs(UnmanagedType.BStr)] ref string CandidateName, [In][Out][MarshalAs(UnmanagedType.BStr)] ref string CandidateDescription);

		/// <summary>
		/// The target step is an eumBrarerixPurchseOrderStatus, the same enum that the read-only
		/// OrderStatus property returns.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809495)]
		bool MoveToWorkflowStep([In] eumBrarerixPurchseOrderStatus RequestedWorkflowStep, [In] short WriteHandle = -1);

		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809496)]
		bool ReadWorkflowSteps();

		/// <summary>
		/// The collection is passed by reference in both directions, so the caller may supply an
		/// existing VBA.Collection or null. Read the variable again afterwards, because it may
		/// refer to another object. GetPreviousWorkflowStep below follows the same pattern.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809497)]
		bool GetNextWorkflowStep([In] eumBrarerixPurchseOrderStatus CurrentWorkflowStep, [In][MarshalAs(UnmanagedType.BStr)] string WorkFlowID, [In][Out][MarshalAs(UnmanagedType.Interface)] ref VBA.Collection PossibleNextWorkFlowSteps);

		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809498)]
		bool GetPreviousWorkflowStep([In] eumBrarerixPurchseOrderStatus CurrentWorkflowStep, [In][MarshalAs(UnmanagedType.BStr)] string WorkFlowID, [In][Out][MarshalAs(UnmanagedType.Interface)] ref VBA.Collection PossiblePrevousWorkFlowSteps);

		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809499)]
		enumBralaZoReturnCodes MarkToDoAsRead([In][MarshalAs(UnmanagedType.BStr)] string Key);

		/// <summary>
		/// As the last declaration, this maps to the last slot the interface describes. Every
		/// member above must keep its position for early-bound calls to reach the right COM
		/// methods.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809533)]
		enumBralaZoReturnCodes CopyPurchasesOrder();
	}
}
