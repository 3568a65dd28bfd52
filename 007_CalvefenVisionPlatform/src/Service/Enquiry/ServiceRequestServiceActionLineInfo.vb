' Holds one read-only service action line for service request enquiries, built from a single row
' of a data reader. The list class passes each row to GetObject, and the CSLA child data portal
' then runs Child_Fetch, which stores the row's columns with LoadProperty. Most properties only
' read back what Child_Fetch stored. The name properties and TypeName, LineTypeName and
' TransactionTypeName are worked out on each read instead. The line type read from the row picks
' which related record fills the object fields: account, product, staff, supplier or meter. The
' private IEnquiryDetail members expose the same stored values.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Metadata
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Commands
Namespace Service.Enquiry
    ''' <summary>
    ''' Marked Serializable so the CSLA data portal can move the object between tiers. No property
    ''' has a setter, so after Child_Fetch the values can only change by loading another row.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class ServiceRequestServiceActionLineInfo
        Inherits CalvefenReadOnlyBase(Of ServiceRequestServiceActionLineInfo)
        Implements ITransactionLineViewerInfo
        Implements IEnquiryDetail

#Region "Properties"

#Region "ITransactionLineViewerInfo"

        ''' <summary>
        ''' The base class declares Id as overridable. Here it also serves as
        ''' ITransactionLineViewerInfo.TransactionLineId, so viewers get the service action line id
        ''' loaded from the ServiceActionLineId column.
        ''' </summary>
        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c As ServiceRequestServiceActionLineInfo) c.Id)
        Public Overrides ReadOnly Property Id As Integer Implements ITransactionLineViewerInfo.TransactionLineId
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property


        Protected Shared ReadOnly _AuditNoProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As ServiceRequestServiceActionLineInfo) c.AuditNo)
        Public ReadOnly Property AuditNo As String
            Get
                Return GetProperty(_AuditNoProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(c As ServiceRequestServiceActionLineInfo) c.TransactionType)
        Public ReadOnly Property TransactionType As Enumerations.TransactionType Implements ITransactionLineViewerInfo.TransactionType
            Get
                Return GetProperty(_TransactionTypeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Child_Fetch never loads this registered field, and the getter below does not read it.
        ''' </summary>
        Protected Shared ReadOnly _TransactionTypeNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As ServiceRequestServiceActionLineInfo) c.TransactionTypeName)
        Public ReadOnly Property TransactionTypeName As String Implements ITransactionLineViewerInfo.TransactionTypeName
            Get
                ' Built from the enum member's name on every read rather than from stored data.
                ' After Child_Fetch TransactionType is always ServiceAction, so this always yields
                ' the friendly form of that name.
                Return StringExtensions.ToFriendlyName(TransactionType.ToString)
            End Get
        End Property

        Protected Shared ReadOnly _TransactionIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c As ServiceRequestServiceActionLineInfo) c.TransactionId)
        Public ReadOnly Property TransactionId As Integer Implements ITransactionLineViewerInfo.TransactionId
            Get
                Return GetProperty(_TransactionIdProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As ServiceRequestServiceActionLineInfo) c.TransactionNumber)
        Public ReadOnly Property TransactionNumber As String
            Get
                Return GetProperty(_TransactionNumberProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c As ServiceRequestServiceActionLineInfo) c.TransactionDate)
        Public ReadOnly Property TransactionDate As Date
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As ServiceRequestServiceActionLineInfo) c.Reference)
        Public ReadOnly Property Reference As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
        End Property

        Protected Shared ReadOnly _LineNumberProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c As ServiceRequestServiceActionLineInfo) c.LineNumber)
        Public ReadOnly Property LineNumber As Integer
            Get
                Return GetProperty(_LineNumberProperty)
            End Get
        End Property


        Protected Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As ServiceRequestServiceActionLineInfo) c.Notes)
        Public ReadOnly Property Notes As String
            Get
                Return GetProperty(_NotesProperty)
            End Get
        End Property

        Protected Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As ServiceRequestServiceActionLineInfo) c.Description)
        Public ReadOnly Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        Protected Shared ReadOnly _QuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c As ServiceRequestServiceActionLineInfo) c.Quantity)
        Public ReadOnly Property Quantity As Decimal
            Get
                Return GetProperty(_QuantityProperty)
            End Get
        End Property

        ''' <summary>
        ''' Holds elapsed time as hours:minutes text. Child_Fetch sets it only when both
        ''' StartDateTime and EndDateTime came back non-null. Otherwise it is never loaded and keeps
        ''' the field's default.
        ''' </summary>
        Protected Shared ReadOnly _QuantityHoursMinutesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As ServiceRequestServiceActionLineInfo) c.QuantityHoursMinutes)
        Public ReadOnly Property QuantityHoursMinutes As String
            Get
                Return GetProperty(_QuantityHoursMinutesProperty)
            End Get
        End Property

        ''' <summary>
        ''' Nullable because the StartDateTime and EndDateTime columns may be null. The
        ''' hours:minutes text is derived from this value and EndDateTime.
        ''' </summary>
        Protected Shared ReadOnly _StartDateTimeProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(c As ServiceRequestServiceActionLineInfo) c.StartDateTime)
        Public ReadOnly Property StartDateTime As Date?
            Get
                Return GetProperty(_StartDateTimeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _EndDateTimeProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(c As ServiceRequestServiceActionLineInfo) c.EndDateTime)
        Public ReadOnly Property EndDateTime As Date?
            Get
                Return GetProperty(_EndDateTimeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _LabourRateProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c As ServiceRequestServiceActionLineInfo) c.LabourRate)
        Public ReadOnly Property LabourRate As Integer
            Get
                Return GetProperty(_LabourRateProperty)
            End Get
        End Property

        Protected Shared ReadOnly _LabourRateCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As ServiceRequestServiceActionLineInfo) c.LabourRateCode)
        Public ReadOnly Property LabourRateCode As String
            Get
                Return GetProperty(_LabourRateCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _LabourRateDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As ServiceRequestServiceActionLineInfo) c.LabourRateDescription)
        Public ReadOnly Property LabourRateDescription As String
            Get
                Return GetProperty(_LabourRateDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Combined from the code and description fields on each read through the shared formatter,
        ''' so it always matches the two stored parts.
        ''' </summary>
        Public ReadOnly Property LabourRateName As String
            Get
                Return CommonCommands.FormatCodeAndDescription(LabourRateCode, LabourRateDescription)
            End Get
        End Property

        Protected Shared ReadOnly _LabourTypeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c As ServiceRequestServiceActionLineInfo) c.LabourType)
        Public ReadOnly Property LabourType As Integer
            Get
                Return GetProperty(_LabourTypeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _LabourTypeCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As ServiceRequestServiceActionLineInfo) c.LabourTypeCode)
        Public ReadOnly Property LabourTypeCode As String
            Get
                Return GetProperty(_LabourTypeCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _LabourTypeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As ServiceRequestServiceActionLineInfo) c.LabourTypeDescription)
        Public ReadOnly Property LabourTypeDescription As String
            Get
                Return GetProperty(_LabourTypeDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Built on each read from LabourTypeCode and LabourTypeDescription by the same shared
        ''' formatter used for the other name properties.
        ''' </summary>
        Public ReadOnly Property LabourTypeName As String
            Get
                Return CommonCommands.FormatCodeAndDescription(LabourTypeCode, LabourTypeDescription)
            End Get
        End Property

        Protected Shared ReadOnly _UnitOfMeasureProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c As ServiceRequestServiceActionLineInfo) c.UnitOfMeasure)
        Public ReadOnly Property UnitOfMeasure As Integer
            Get
                Return GetProperty(_UnitOfMeasureProperty)
            End Get
        End Property

        Protected Shared ReadOnly _UnitOfMeasureCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As ServiceRequestServiceActionLineInfo) c.UnitOfMeasureCode)
        Public ReadOnly Property UnitOfMeasureCode As String
            Get
                Return GetProperty(_UnitOfMeasureCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _UnitOfMeasureDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As ServiceRequestServiceActionLineInfo) c.UnitOfMeasureDescription)
        Public ReadOnly Property UnitOfMeasureDescription As String
            Get
                Return GetProperty(_UnitOfMeasureDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Built on each read from the unit of measure code and description, in the same way as the
        ''' other name properties.
        ''' </summary>
        Public ReadOnly Property UnitOfMeasureName As String
            Get
                Return CommonCommands.FormatCodeAndDescription(UnitOfMeasureCode, UnitOfMeasureDescription)
            End Get
        End Property

        Protected Shared ReadOnly _LocationProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c As ServiceRequestServiceActionLineInfo) c.Location)
        Public ReadOnly Property Location As Integer
            Get
                Return GetProperty(_LocationProperty)
            End Get
        End Property

        Protected Shared ReadOnly _LocationCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As ServiceRequestServiceActionLineInfo) c.LocationCode)
        Public ReadOnly Property LocationCode As String
            Get
                Return GetProperty(_LocationCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _LocationDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As ServiceRequestServiceActionLineInfo) c.LocationDescription)
        Public ReadOnly Property LocationDescription As String
            Get
                Return GetProperty(_LocationDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Built on each read from the location code and description, in the same way as the other
        ''' name properties.
        ''' </summary>
        Public ReadOnly Property LocationName As String
            Get
                Return CommonCommands.FormatCodeAndDescription(LocationCode, LocationDescription)
            End Get
        End Property

        Protected Shared ReadOnly _UnitChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c As ServiceRequestServiceActionLineInfo) c.UnitCharge)
        Public ReadOnly Property UnitCharge As Decimal
            Get
                Return GetProperty(_UnitChargeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Loaded from the same Charge column as ExtendedPrice, so the two always hold the same
        ''' value for a fetched line.
        ''' </summary>
        Protected Shared ReadOnly _ChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c As ServiceRequestServiceActionLineInfo) c.Charge)
        Public ReadOnly Property Charge As Decimal
            Get
                Return GetProperty(_ChargeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _CostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c As ServiceRequestServiceActionLineInfo) c.Cost)
        Public ReadOnly Property Cost As Decimal
            Get
                Return GetProperty(_CostProperty)
            End Get
        End Property

        Protected Shared ReadOnly _UnitCostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c As ServiceRequestServiceActionLineInfo) c.UnitCost)
        Public ReadOnly Property UnitCost As Decimal
            Get
                Return GetProperty(_UnitCostProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TaxProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c As ServiceRequestServiceActionLineInfo) c.Tax)
        Public ReadOnly Property Tax As Decimal
            Get
                Return GetProperty(_TaxProperty)
            End Get
        End Property

        ''' <summary>
        ''' Holds the tax code's integer id from TaxCodeId. TaxCodeCode and TaxCodeDescription hold
        ''' its text parts, and no combined name property exists for them.
        ''' </summary>
        Protected Shared ReadOnly _TaxCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c As ServiceRequestServiceActionLineInfo) c.TaxCode)
        Public ReadOnly Property TaxCode As Integer
            Get
                Return GetProperty(_TaxCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TaxCodeCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As ServiceRequestServiceActionLineInfo) c.TaxCodeCode)
        Public ReadOnly Property TaxCodeCode As String
            Get
                Return GetProperty(_TaxCodeCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TaxCodeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As ServiceRequestServiceActionLineInfo) c.TaxCodeDescription)
        Public ReadOnly Property TaxCodeDescription As String
            Get
                Return GetProperty(_TaxCodeDescriptionProperty)
            End Get
        End Property

        Protected Shared ReadOnly _CreatedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As ServiceRequestServiceActionLineInfo) c.CreatedBy)
        Public ReadOnly Property CreatedBy As String
            Get
                Return GetProperty(_CreatedByProperty)
            End Get
        End Property

        Protected Shared ReadOnly _CreatedOnProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c As ServiceRequestServiceActionLineInfo) c.CreatedOn)
        Public ReadOnly Property CreatedOn As Date
            Get
                Return GetProperty(_CreatedOnProperty)
            End Get
        End Property

        Protected Shared ReadOnly _LastModifiedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As ServiceRequestServiceActionLineInfo) c.LastModifiedBy)
        Public ReadOnly Property LastModifiedBy As String
            Get
                Return GetProperty(_LastModifiedByProperty)
            End Get
        End Property

        Protected Shared ReadOnly _LastModifiedOnProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c As ServiceRequestServiceActionLineInfo) c.LastModifiedOn)
        Public ReadOnly Property LastModifiedOn As Date
            Get
                Return GetProperty(_LastModifiedOnProperty)
            End Get
        End Property

        ''' <summary>
        ''' Loaded straight from the HasDocument column of the row.
        ''' </summary>
        Protected Shared ReadOnly _HasDocumentProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c As ServiceRequestServiceActionLineInfo) c.HasDocument)
        Public ReadOnly Property HasDocument As Boolean
            Get
                Return GetProperty(_HasDocumentProperty)
            End Get
        End Property


#End Region

#Region "IEnquiryDetail Properties"

        ''' <summary>
        ''' Set by the line type case in Child_Fetch. It is Account, Product, Staff or Supplier for
        ''' GL, IC, LB and PI lines, and None for MR lines. It is not loaded for any other line
        ''' type.
        ''' </summary>
        Protected Shared ReadOnly _ObjectTypeProperty As PropertyInfo(Of ObjectType) = RegisterProperty(Of ObjectType)(Function(c As ServiceRequestServiceActionLineInfo) c.ObjectType)
        Public ReadOnly Property ObjectType As ObjectType
            Get
                Return GetProperty(_ObjectTypeProperty)
            End Get
        End Property
        ''' <summary>
        ''' Registered under the name TypeName but never loaded. The getter derives the text from
        ''' ObjectType each time instead.
        ''' </summary>
        Protected Shared ReadOnly _ObjectTypeNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As ServiceRequestServiceActionLineInfo) c.TypeName)
        Public ReadOnly Property TypeName As String
            Get
                ' Gives the friendly form of the ObjectType member name. For an MR line this comes
                ' from ObjectType.None.
                Return ObjectType.ToString.ToFriendlyName
            End Get
        End Property

        ''' <summary>
        ''' Not loaded for MR lines, which fill only the meter code and description. Such lines keep
        ''' the integer default of 0 here.
        ''' </summary>
        Protected Shared ReadOnly _ObjectIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c As ServiceRequestServiceActionLineInfo) c.ObjectId)
        Public ReadOnly Property ObjectId As Integer
            Get
                Return GetProperty(_ObjectIdProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ObjectCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As ServiceRequestServiceActionLineInfo) c.ObjectCode)
        Public ReadOnly Property ObjectCode As String
            Get
                Return GetProperty(_ObjectCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ObjectDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As ServiceRequestServiceActionLineInfo) c.ObjectDescription)
        Public ReadOnly Property ObjectDescription As String
            Get
                Return GetProperty(_ObjectDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Joins the object code and description for display. For MR lines these hold the meter
        ''' code and description.
        ''' </summary>
        Public ReadOnly Property ObjectName As String
            Get
                Return CommonCommands.FormatCodeAndDescription(ObjectCode, ObjectDescription)
            End Get
        End Property

        ''' <summary>
        ''' Loaded from ServiceActionLineTypeId before anything else that depends on it. The Select
        ''' Case in Child_Fetch reads this property to choose which object columns to load.
        ''' </summary>
        Protected Shared ReadOnly _LineType As PropertyInfo(Of ServiceLineType) = RegisterProperty(Of ServiceLineType)(Function(c As ServiceRequestServiceActionLineInfo) c.Linetype)
        Public ReadOnly Property Linetype As ServiceLineType
            Get
                Return GetProperty(_LineType)
            End Get
        End Property

        Public ReadOnly Property LineTypeName As String
            Get
                ' The "g" format gives the enum member's name, or its number if the stored value
                ' is not a defined member. That text is then made friendly for display.
                Return String.Format("{0:g}", Linetype).ToFriendlyName
            End Get
        End Property

        ''' <summary>
        ''' Taken from the Charge column, the same source as Charge.
        ''' </summary>
        Protected Shared ReadOnly _ExtendedPriceProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c As ServiceRequestServiceActionLineInfo) c.ExtendedPrice)
        Public ReadOnly Property ExtendedPrice As Decimal
            Get
                Return GetProperty(_ExtendedPriceProperty)
            End Get
        End Property


#Region "Properties For Meter Reading Line Extensions"

        ''' <summary>
        ''' Loaded only for MR lines, through a nullable read. For every other line type it stays
        ''' Nothing, and an MR row with a null Reading also gives Nothing.
        ''' </summary>
        Private Shared ReadOnly _ReadingProperty As PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c As ServiceRequestServiceActionLineInfo) c.Reading)
        Public ReadOnly Property Reading As Decimal?
            Get
                Return GetProperty(_ReadingProperty)
            End Get
        End Property

        ''' <summary>
        ''' Set only for MR lines, from the nullable ReadingDate column. Otherwise it stays Nothing.
        ''' </summary>
        Protected Shared ReadOnly _ReadingDateProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(c As ServiceRequestServiceActionLineInfo) c.ReadingDate)
        Public ReadOnly Property ReadingDate As Date?
            Get
                Return GetProperty(_ReadingDateProperty)
            End Get
        End Property

#End Region


#End Region


#Region "IEnquiryDetail"

        ''' <summary>
        ''' The IEnquiryDetail members are private explicit implementations. Enquiry code that works
        ''' through the interface sees these values, and callers of the class use the public
        ''' properties.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_LineNumber As Integer Implements IEnquiryDetail.LineNumber
            Get
                Return LineNumber
            End Get
        End Property

        ''' <summary>
        ''' Wraps the stored TransactionType in a Nullable. After a fetch it always has a value,
        ''' ServiceAction.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_TransactionType As Nullable(Of TransactionType) Implements IEnquiryDetail.TransactionType
            Get
                Return TransactionType
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetail_TransactionId As Integer Implements IEnquiryDetail.TransactionId
            Get
                Return TransactionId
            End Get
        End Property

        ''' <summary>
        ''' A service action line has no alternate transaction, so the interface always gets Nothing
        ''' here and 0 for the alternate id below.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_AlternateTransactionType As Nullable(Of TransactionType) Implements IEnquiryDetail.AlternateTransactionType
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetail_AlternateTransactionId As Integer Implements IEnquiryDetail.AlternateTransactionId
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Passes through the line-type-dependent ObjectType. For MR lines this is None.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_ObjectType As ObjectType Implements IEnquiryDetail.ObjectType
            Get
                Return ObjectType
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetail_ObjectId As Integer Implements IEnquiryDetail.ObjectId
            Get
                Return ObjectId
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetail_AuditNo As String Implements IEnquiryDetail.AuditNo
            Get
                Return AuditNo
            End Get
        End Property

        ''' <summary>
        ''' Service action lines carry no source order link, so both source order members return 0.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_SourceOrderId As Integer Implements IEnquiryDetail.SourceOrderId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetail_SourceOrderLineId As Integer Implements IEnquiryDetail.SourceOrderLineId
            Get
                Return 0
            End Get
        End Property
#End Region

#End Region


#Region "Factory Methods"
        ''' <summary>
        ''' Reads only the reader's current row and never calls Read itself. The caller must already
        ''' have advanced the reader to a valid row, as the list's loop does. FetchChild builds a
        ''' new instance and routes the reader to Child_Fetch.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As ServiceRequestServiceActionLineInfo
            Return DataPortal.FetchChild(Of ServiceRequestServiceActionLineInfo)(edr)
        End Function

#End Region

#Region "Data Access"

        ''' <summary>
        ''' Fills every stored value from the current row. LoadProperty is used because the
        ''' properties are read-only and it sets values without authorization checks. The order
        ''' matters in two places: the line type must be loaded before the Select Case reads it, and
        ''' the start and end times before the hours:minutes step uses them.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            ' Fixed rather than read from a column, because every row from this source is a
            ' service action line.
            LoadProperty(_TransactionTypeProperty, Enumerations.TransactionType.ServiceAction)
            LoadProperty(_TransactionIdProperty, edr.GetInteger("ServiceActionId"))
            LoadProperty(_TransactionNumberProperty, edr.GetString("ServiceActionNumber"))
            LoadProperty(_TransactionDateProperty, edr.GetDateTime("TransactionDate"))
            LoadProperty(_ReferenceProperty, edr.GetString("Reference"))
            ' The line's own id, which also backs TransactionLineId through the overridden Id.
            LoadProperty(_IdProperty, edr.GetInteger("ServiceActionLineId"))
            LoadProperty(_LineNumberProperty, edr.GetInteger("LineNo"))
            LoadProperty(_NotesProperty, edr.GetString("Notes"))
            LoadProperty(_DescriptionProperty, edr.GetString("Description"))
            ' ExtendedPrice is filled from the Charge column. Charge is loaded again from the same
            ' column further down.
            LoadProperty(_ExtendedPriceProperty, edr.GetDecimal("Charge"))
            LoadProperty(_TaxProperty, edr.GetDecimal("Tax"))
            ' Converts the ServiceActionLineTypeId column into the ServiceLineType enum. The
            ' Select Case below depends on it.
            LoadProperty(_LineType, edr.GetEnum(Of ServiceLineType)("ServiceActionLineTypeId"))

            ' Each line type draws its object id, code and description from a different set of
            ' columns in the row. A line type not listed here leaves ObjectType, ObjectId,
            ' ObjectCode and ObjectDescription at their defaults.
            Select Case Linetype
                ' GL lines point at an account, using the AccountId, AccountCode and
                ' AccountDescription columns.
                Case ServiceLineType.GL
                    LoadProperty(_ObjectTypeProperty, ObjectType.Account)
                    LoadProperty(_ObjectIdProperty, edr.GetInteger("AccountId"))
                    LoadProperty(_ObjectCodeProperty, edr.GetString("AccountCode"))
                    LoadProperty(_ObjectDescriptionProperty, edr.GetString("AccountDescription"))
                ' IC lines point at a product, using the Product columns.
                Case ServiceLineType.IC
                    LoadProperty(_ObjectTypeProperty, ObjectType.Product)
                    LoadProperty(_ObjectIdProperty, edr.GetInteger("ProductId"))
                    LoadProperty(_ObjectCodeProperty, edr.GetString("ProductCode"))
                    LoadProperty(_ObjectDescriptionProperty, edr.GetString("ProductDescription"))
                ' LB lines point at a staff member, using the Staff columns.
                Case ServiceLineType.LB
                    LoadProperty(_ObjectTypeProperty, ObjectType.Staff)
                    LoadProperty(_ObjectIdProperty, edr.GetInteger("StaffId"))
                    LoadProperty(_ObjectCodeProperty, edr.GetString("StaffCode"))
                    LoadProperty(_ObjectDescriptionProperty, edr.GetString("StaffDescription"))
                ' PI lines point at a supplier, using the Supplier columns.
                Case ServiceLineType.PI
                    LoadProperty(_ObjectTypeProperty, ObjectType.Supplier)
                    LoadProperty(_ObjectIdProperty, edr.GetInteger("SupplierId"))
                    LoadProperty(_ObjectCodeProperty, edr.GetString("SupplierCode"))
                    LoadProperty(_ObjectDescriptionProperty, edr.GetString("SupplierDescription"))
                ' MR lines are the only case with no object id. They load the meter code and
                ' description as the object text, plus the reading fields.
                Case ServiceLineType.MR
                    LoadProperty(_ObjectTypeProperty, ObjectType.None)
                    LoadProperty(_ObjectCodeProperty, edr.GetString("MeterCode"))
                    LoadProperty(_ObjectDescriptionProperty, edr.GetString("MeterDescription"))

                    ' Nullable reads, so a null reading or reading date becomes Nothing rather
                    ' than a default number or date.
                    LoadProperty(Of Decimal?)(_ReadingProperty, edr.GetNullableDecimal("Reading"))
                    LoadProperty(Of Date?)(_ReadingDateProperty, edr.GetNullableDateTime("ReadingDate"))
            End Select

            ' Tax code and document columns are read for every line type, after the
            ' line-type-specific part.
            LoadProperty(_TaxCodeProperty, edr.GetInteger("TaxCodeId"))
            LoadProperty(_TaxCodeCodeProperty, edr.GetString("TaxCodeCode"))
            LoadProperty(_TaxCodeDescriptionProperty, edr.GetString("TaxCodeDescription"))
            LoadProperty(_HasDocumentProperty, edr.GetBoolean("HasDocument"))

            ' Both times are read as nullable. They must be loaded before the duration step below,
            ' which reads them back through the public properties.
            LoadProperty(Of Date?)(_StartDateTimeProperty, edr.GetNullableDateTime("StartDateTime"))
            LoadProperty(Of Date?)(_EndDateTimeProperty, edr.GetNullableDateTime("EndDateTime"))


            ' The duration is only produced when both ends exist. If either is null,
            ' QuantityHoursMinutes is not loaded at all.
            If EndDateTime.HasValue Then
                If StartDateTime.HasValue Then
                    ' Seconds are dropped from the result. Days are folded into hours so spans
                    ' over a day do not wrap. For example, 08:15 to 10:40 the next day gives 1
                    ' day, 2 hours and 25 minutes. That becomes 1*24+2 = 26 hours, shown as
                    ' "26:25". A 5-minute remainder would show as "05".
                    Dim dateDiff As TimeSpan = EndDateTime.Value.Subtract(StartDateTime.Value)
                    'display time in hr:mm format
                    LoadProperty(Of String)(_QuantityHoursMinutesProperty, String.Format("{0:0}:{1:00}", dateDiff.Days * 24 + dateDiff.Hours, dateDiff.Minutes))
                End If
            End If

            ' Quantity is read from its own column and is not derived from the start and end
            ' times.
            LoadProperty(_QuantityProperty, edr.GetDecimal("Quantity"))
            LoadProperty(_UnitOfMeasureProperty, edr.GetInteger("UnitOfMeasureId"))
            LoadProperty(_UnitOfMeasureCodeProperty, edr.GetString("UnitOfMeasureCode"))
            LoadProperty(_UnitOfMeasureDescriptionProperty, edr.GetString("UnitOfMeasureDescription"))

            ' Location id, code and description come from the row, and LocationName combines the
            ' last two on read.
            LoadProperty(_LocationProperty, edr.GetInteger("LocationId"))
            LoadProperty(_LocationCodeProperty, edr.GetString("LocationCode"))
            LoadProperty(_LocationDescriptionProperty, edr.GetString("LocationDescription"))

            ' Unit and total charge and cost are copied as stored. No arithmetic links them here.
            LoadProperty(_UnitChargeProperty, edr.GetDecimal("UnitCharge"))
            LoadProperty(_ChargeProperty, edr.GetDecimal("Charge"))
            LoadProperty(_UnitCostProperty, edr.GetDecimal("UnitCost"))
            LoadProperty(_CostProperty, edr.GetDecimal("Cost"))

            ' Labour rate and labour type fields are read for every line type, not only LB lines.
            LoadProperty(_LabourRateProperty, edr.GetInteger("LabourRateId"))
            LoadProperty(_LabourRateCodeProperty, edr.GetString("LabourRateCode"))
            LoadProperty(_LabourRateDescriptionProperty, edr.GetString("LabourRateDescription"))

            LoadProperty(_LabourTypeProperty, edr.GetInteger("LabourTypeId"))
            LoadProperty(_LabourTypeCodeProperty, edr.GetString("LabourTypeCode"))
            LoadProperty(_LabourTypeDescriptionProperty, edr.GetString("LabourTypeDescription"))

            ' The audit number is loaded last. It is also exposed through IEnquiryDetail.AuditNo.
            LoadProperty(_AuditNoProperty, edr.GetString("AuditNo"))

        End Sub

#End Region

    End Class
End Namespace
