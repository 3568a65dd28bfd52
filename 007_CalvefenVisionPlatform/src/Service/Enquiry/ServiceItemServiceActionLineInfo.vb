' Provides read-only enquiry rows for the service action lines recorded against one service item
' within a date range. ServiceItemServiceActionLineInfoList.GetList wraps the item id and dates in
' a criteria object and hands it to the CSLA data portal, whose DataPortal_Fetch runs a stored
' procedure and turns each result row into a child through
' ServiceItemServiceActionLineInfo.GetObject and Child_Fetch. Child_Fetch fixes the transaction
' type to ServiceAction and uses the line type to decide which account, product, staff, supplier
' or meter columns fill the shared object fields. The list is writable only while it loads and is
' locked again afterwards. A small timesheet history class sets its object type to ServiceItem
' when constructed.
Option Infer On

Imports System.ComponentModel.DataAnnotations
Imports Csla
Imports Calvefen.Vision.Platform.Commands
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Core.Attributes
Imports Calvefen.Vision.Platform.Core.Extensions
Imports Calvefen.Vision.Platform.Core.Security
Imports Calvefen.Vision.Platform.Extensions

Namespace Service.Enquiry

#Region " ServiceItemServiceActionLineInfo "

    ''' <summary>
    ''' One service action line as seen from a service item. Every value is set through LoadProperty
    ''' in Child_Fetch, and the public properties only read it back. The same data is exposed to
    ''' line viewers through ITransactionLineViewerInfo and to enquiry screens through
    ''' IEnquiryDetail.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class ServiceItemServiceActionLineInfo
        Inherits CalvefenReadOnlyBase(Of ServiceItemServiceActionLineInfo)
        Implements ITransactionLineViewerInfo, IEnquiryDetail

#Region " Business Methods "

#Region " Properties "

        ''' <summary>
        ''' Holds the service action line id, read from the ServiceActionLineId column. It overrides
        ''' the base Id and doubles as TransactionLineId for the line viewer.
        ''' </summary>
        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        <Display(Name:="Id", Description:=""),
        SpellCheckerProperty(LookupList.None, False),
        System.ComponentModel.DataObjectField(True, True)>
        Public Overrides ReadOnly Property Id As Integer Implements ITransactionLineViewerInfo.TransactionLineId
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Copied from the AuditNo column and also handed out through the private
        ''' IEnquiryDetail.AuditNo implementation.
        ''' </summary>
        Protected Shared ReadOnly _AuditNoProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AuditNo)
        <Display(Name:="Audit No", Description:=""),
         SpellCheckerProperty(LookupList.None, False)>
        Public ReadOnly Property AuditNo As String
            Get
                Return GetProperty(_AuditNoProperty)
            End Get
        End Property

        ''' <summary>
        ''' Child_Fetch sets this to TransactionType.ServiceAction for every row rather than reading
        ''' it from the data, so all rows share one transaction type.
        ''' </summary>
        Protected Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(c) c.TransactionType)
        <Display(Name:="Transaction Type", Description:="")> _
        <SpellCheckerProperty(LookupList.None, False)> _
        Public ReadOnly Property TransactionType() As TransactionType Implements ITransactionLineViewerInfo.TransactionType
            Get
                Return GetProperty(_TransactionTypeProperty)
            End Get
        End Property

        ''' <summary>
        ''' The getter builds the value from TransactionType on each read and does not read this
        ''' registered property.
        ''' </summary>
        Protected Shared ReadOnly _TransactionTypeNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionTypeName)
        <Display(Name:="Transaction Type Name", Description:="")> _
        <SpellCheckerProperty(LookupList.None, False)> _
        Public ReadOnly Property TransactionTypeName As String Implements ITransactionLineViewerInfo.TransactionTypeName
            Get
                ' Because TransactionType is always ServiceAction here, this always yields the
                ' friendly form of the ServiceAction enum name.
                Return TransactionType.ToString.ToFriendlyName()
            End Get
        End Property

        ''' <summary>
        ''' Holds the ServiceActionId column, which is the parent action rather than the line; the
        ''' line id is in Id.
        ''' </summary>
        Protected Shared ReadOnly _TransactionIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TransactionId)
        <Display(Name:="Transaction Id", Description:="")> _
        <SpellCheckerProperty(LookupList.None, False)> _
        Public ReadOnly Property TransactionId As Integer Implements ITransactionLineViewerInfo.TransactionId
            Get
                Return GetProperty(_TransactionIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Read from the ServiceActionNumber column.
        ''' </summary>
        Protected Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionNumber)
        <Display(Name:="Transaction Number", Description:="")> _
        <SpellCheckerProperty(LookupList.None, False)> _
        Public ReadOnly Property TransactionNumber() As String
            Get
                Return GetProperty(_TransactionNumberProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.TransactionDate)
        <Display(Name:="Date", Description:="")> _
        <SpellCheckerProperty(LookupList.None, False)> _
        Public ReadOnly Property TransactionDate() As Date
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
        End Property

        ''' <summary>
        ''' Loaded from the Reference column and labelled for display as the customer's order
        ''' number.
        ''' </summary>
        Protected Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
        <Display(Name:="Customers Order No", Description:="")> _
        <SpellCheckerProperty(LookupList.None, False)> _
        Public ReadOnly Property Reference() As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
        End Property

        ''' <summary>
        ''' Read from the LineNo column and also exposed as IEnquiryDetail.LineNumber.
        ''' </summary>
        Protected Shared ReadOnly _LineNumberProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.LineNumber)
        <Display(Name:="Line No", Description:="")> _
        <SpellCheckerProperty(LookupList.None, False)> _
        Public ReadOnly Property LineNumber() As Integer
            Get
                Return GetProperty(_LineNumberProperty)
            End Get
        End Property

        ''' <summary>
        ''' Free text from the Notes column; the spell checker flag is True here, unlike most other
        ''' fields.
        ''' </summary>
        Protected Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)
        <Display(Name:="Notes", Description:="")>
        <SpellCheckerProperty(LookupList.None, True)>
        Public ReadOnly Property Notes() As String
            Get
                Return GetProperty(_NotesProperty)
            End Get
        End Property

        ''' <summary>
        ''' Loaded from the Description column and shown as the task description.
        ''' </summary>
        Protected Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        <Display(Name:="Task Description", Description:="")>
        <SpellCheckerProperty(LookupList.None, True)>
        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Read straight from the Quantity column. It is not derived from, or checked against, the
        ''' start and end times behind QuantityHoursMinutes.
        ''' </summary>
        Protected Shared ReadOnly _QuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Quantity)
        <Display(Name:="Quantity", Description:="")> _
        <SpellCheckerProperty(LookupList.None, False)>
        Public ReadOnly Property Quantity() As Decimal
            Get
                Return GetProperty(_QuantityProperty)
            End Get
        End Property

        ''' <summary>
        ''' Loaded only when both StartDateTime and EndDateTime have values. Otherwise it keeps its
        ''' registered default.
        ''' </summary>
        Protected Shared ReadOnly _QuantityHoursMinutesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.QuantityHoursMinutes)
        <Display(Name:="Quantity in Hours and Minutes", Description:="")>
        Public ReadOnly Property QuantityHoursMinutes As String
            Get
                Return GetProperty(_QuantityHoursMinutesProperty)
            End Get
        End Property

        ''' <summary>
        ''' Nullable because the StartDateTime column may be null. A null here suppresses
        ''' QuantityHoursMinutes.
        ''' </summary>
        Protected Shared ReadOnly _StartDateTimeProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(c) c.StartDateTime)
        <Display(Name:="Start Date Time", Description:="")>
        Public ReadOnly Property StartDateTime As Date?
            Get
                Return GetProperty(_StartDateTimeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Nullable end of the timed period; both ends are needed before a duration is formatted.
        ''' </summary>
        Protected Shared ReadOnly _EndDateTimeProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(c) c.EndDateTime)
        <Display(Name:="End Date Time", Description:="")>
        Public ReadOnly Property EndDateTime As Date?
            Get
                Return GetProperty(_EndDateTimeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Holds the LabourRateId key. The matching code and description are loaded alongside it so
        ''' the display does not need a lookup.
        ''' </summary>
        Protected Shared ReadOnly _LabourRateProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.LabourRate)
        <Display(Name:="Labour Rate ID", Description:="")>
        Public ReadOnly Property LabourRate() As Integer
            Get
                Return GetProperty(_LabourRateProperty)
            End Get
        End Property

        Protected Shared ReadOnly _LabourRateCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LabourRateCode)
        <Display(Name:="Labour Rate Code", Description:=""),
        SpellCheckerProperty(LookupList.None, False)>
        Public ReadOnly Property LabourRateCode() As String
            Get
                Return GetProperty(_LabourRateCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _LabourRateDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LabourRateDescription)
        <Display(Name:="Labour Rate Description", Description:="")> _
        <SpellCheckerProperty(LookupList.None, False)> _
        Public ReadOnly Property LabourRateDescription() As String
            Get
                Return GetProperty(_LabourRateDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Not a registered property: it is rebuilt on every read by joining LabourRateCode and
        ''' LabourRateDescription through CommonCommands.FormatCodeAndDescription.
        ''' </summary>
        <Display(Name:="Labour Rate", Description:="")> _
        Public ReadOnly Property LabourRateName() As String
            Get
                Return CommonCommands.FormatCodeAndDescription(LabourRateCode, LabourRateDescription)
            End Get
        End Property

        Protected Shared ReadOnly _LabourTypeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.LabourType)
        <Display(Name:="Labour Type ID", Description:="")>
        Public ReadOnly Property LabourType() As Integer
            Get
                Return GetProperty(_LabourTypeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _LabourTypeCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LabourTypeCode)
        <Display(Name:="Labour Type Code", Description:=""),
        SpellCheckerProperty(LookupList.None, False)>
        Public ReadOnly Property LabourTypeCode() As String
            Get
                Return GetProperty(_LabourTypeCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _LabourTypeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LabourTypeDescription)
        <Display(Name:="Labour Type Description", Description:="")> _
        <SpellCheckerProperty(LookupList.None, False)> _
        Public ReadOnly Property LabourTypeDescription() As String
            Get
                Return GetProperty(_LabourTypeDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Computed on each read from the labour type code and description, like LabourRateName.
        ''' </summary>
        <Display(Name:="Labour Type", Description:="")> _
        Public ReadOnly Property LabourTypeName() As String
            Get
                Return CommonCommands.FormatCodeAndDescription(LabourTypeCode, LabourTypeDescription)
            End Get
        End Property

        Protected Shared ReadOnly _UnitOfMeasureProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.UnitOfMeasure)
        <Display(Name:="Unit of Measure ID", Description:="")>
        Public ReadOnly Property UnitOfMeasure() As Integer
            Get
                Return GetProperty(_UnitOfMeasureProperty)
            End Get
        End Property

        Protected Shared ReadOnly _UnitOfMeasureCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.UnitOfMeasureCode)
        <Display(Name:="Unit of Measure Code", Description:=""),
         SpellCheckerProperty(LookupList.None, False)>
        Public ReadOnly Property UnitOfMeasureCode() As String
            Get
                Return GetProperty(_UnitOfMeasureCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _UnitOfMeasureDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.UnitOfMeasureDescription)
        <Display(Name:="Unit of Measure Description", Description:="")> _
        <SpellCheckerProperty(LookupList.None, False)> _
        Public ReadOnly Property UnitOfMeasureDescription() As String
            Get
                Return GetProperty(_UnitOfMeasureDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Combines the unit of measure code and description at read time; it has no backing field.
        ''' </summary>
        <Display(Name:="UnitOfMeasure", Description:="")> _
        Public ReadOnly Property UnitOfMeasureName() As String
            Get
                Return CommonCommands.FormatCodeAndDescription(UnitOfMeasureCode, UnitOfMeasureDescription)
            End Get
        End Property

        Protected Shared ReadOnly _LocationProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Location)
        <Display(Name:="Location ID", Description:="")>
        Public ReadOnly Property Location() As Integer
            Get
                Return GetProperty(_LocationProperty)
            End Get
        End Property

        Protected Shared ReadOnly _LocationCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LocationCode)
        <Display(Name:="Location Code", Description:=""),
         SpellCheckerProperty(LookupList.None, False)>
        Public ReadOnly Property LocationCode() As String
            Get
                Return GetProperty(_LocationCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _LocationDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LocationDescription)
        <Display(Name:="Location Description", Description:=""),
         SpellCheckerProperty(LookupList.None, False)>
        Public ReadOnly Property LocationDescription() As String
            Get
                Return GetProperty(_LocationDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Combines the location code and description at read time; it has no backing field.
        ''' </summary>
        <Display(Name:="Location", Description:="")> _
        Public ReadOnly Property LocationName() As String
            Get
                Return CommonCommands.FormatCodeAndDescription(LocationCode, LocationDescription)
            End Get
        End Property

        ''' <summary>
        ''' Read from the UnitCharge column, independent of Charge.
        ''' </summary>
        Protected Shared ReadOnly _UnitChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.UnitCharge)
        <Display(Name:="Unit Charge", Description:="")> _
        <SpellCheckerProperty(LookupList.None, False)>
        Public ReadOnly Property UnitCharge() As Decimal
            Get
                Return GetProperty(_UnitChargeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Read from the Charge column. ExtendedPrice is loaded from the same column, so the two
        ''' always hold equal values.
        ''' </summary>
        Protected Shared ReadOnly _ChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Charge)
        <Display(Name:="Charge", Description:="")> _
        <SpellCheckerProperty(LookupList.None, False)>
        Public ReadOnly Property Charge() As Decimal
            Get
                Return GetProperty(_ChargeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _CostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Cost)
        <Display(Name:="Cost", Description:="")> _
        <SpellCheckerProperty(LookupList.None, False)>
        Public ReadOnly Property Cost() As Decimal
            Get
                Return GetProperty(_CostProperty)
            End Get
        End Property

        Protected Shared ReadOnly _UnitCostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.UnitCost)
        <Display(Name:="Unit Cost", Description:="")> _
        <SpellCheckerProperty(LookupList.None, False)>
        Public ReadOnly Property UnitCost() As Decimal
            Get
                Return GetProperty(_UnitCostProperty)
            End Get
        End Property

        ''' <summary>
        ''' Tax amount from the Tax column, loaded early in Child_Fetch. The tax code fields below
        ''' are loaded later.
        ''' </summary>
        Protected Shared ReadOnly _TaxProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Tax)
        <Display(Name:="Tax", Description:="")> _
        <SpellCheckerProperty(LookupList.None, False)>
        Public ReadOnly Property Tax() As Decimal
            Get
                Return GetProperty(_TaxProperty)
            End Get
        End Property

        ''' <summary>
        ''' Holds the TaxCodeId key. TaxCodeCode and TaxCodeDescription carry its display text.
        ''' </summary>
        Protected Shared ReadOnly _TaxCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TaxCode)
        <Display(Name:="Tax Code ID", Description:="")> _
         Public ReadOnly Property TaxCode() As Integer
            Get
                Return GetProperty(_TaxCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TaxCodeCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TaxCodeCode)
        <Display(Name:="Tax Code Code", Description:=""),
         SpellCheckerProperty(LookupList.None, False)>
        Public ReadOnly Property TaxCodeCode() As String
            Get
                Return GetProperty(_TaxCodeCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TaxCodeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TaxCodeDescription)
        <Display(Name:="Tax Code Description", Description:=""),
         SpellCheckerProperty(LookupList.None, False)>
        Public ReadOnly Property TaxCodeDescription() As String
            Get
                Return GetProperty(_TaxCodeDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Audit fields are registered but Child_Fetch loads none of them, so they keep their
        ''' registered defaults.
        ''' </summary>
        Protected Shared ReadOnly _CreatedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CreatedBy)
        <Display(Name:="Created By", Description:=""),
         SpellCheckerProperty(LookupList.None, False)>
        Public ReadOnly Property CreatedBy() As String
            Get
                Return GetProperty(_CreatedByProperty)
            End Get
        End Property

        Protected Shared ReadOnly _CreatedOnProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.CreatedOn)
        <Display(Name:="Created On", Description:=""),
         SpellCheckerProperty(LookupList.None, False)>
        Public ReadOnly Property CreatedOn() As Date
            Get
                Return GetProperty(_CreatedOnProperty)
            End Get
        End Property

        Protected Shared ReadOnly _LastModifiedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LastModifiedBy)
        <Display(Name:="Last Modified By", Description:="")> _
        <SpellCheckerProperty(LookupList.None, False)>
        Public ReadOnly Property LastModifiedBy() As String
            Get
                Return GetProperty(_LastModifiedByProperty)
            End Get
        End Property

        Protected Shared ReadOnly _LastModifiedOnProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.LastModifiedOn)
        <Display(Name:="Last Modified On", Description:="")> _
        <SpellCheckerProperty(LookupList.None, False)>
        Public ReadOnly Property LastModifiedOn() As Date
            Get
                Return GetProperty(_LastModifiedOnProperty)
            End Get
        End Property

        ''' <summary>
        ''' Read from the HasDocument column.
        ''' </summary>
        Protected Shared ReadOnly _HasDocumentProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.HasDocument)
        <Display(Name:="HasDocument", Description:="")> _
        Public ReadOnly Property HasDocument() As Boolean
            Get
                Return GetProperty(_HasDocumentProperty)
            End Get
        End Property

        ''' <summary>
        ''' Set by the line type branch in Child_Fetch, for example Account for GL lines and None
        ''' for MR lines. It stays at its default for any line type the Select does not list.
        ''' </summary>
        Protected Shared ReadOnly _ObjectTypeProperty As PropertyInfo(Of ObjectType) = RegisterProperty(Of ObjectType)(Function(c) c.ObjectType)
        <SpellCheckerProperty(LookupList.None, False)>
        Public ReadOnly Property ObjectType As ObjectType
            Get
                Return GetProperty(_ObjectTypeProperty)
            End Get
        End Property

        ''' <summary>
        ''' The getter reads ObjectType through the IEnquiryDetail cast, which ObjectType1 maps back
        ''' to the public ObjectType. It does not read this registered property.
        ''' </summary>
        Protected Shared ReadOnly _ObjectTypeNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TypeName)
        <Display(Name:="Type Name"),
         SpellCheckerProperty(LookupList.None, False)>
        Public ReadOnly Property TypeName As String
            Get
                Return ((CType(Me, IEnquiryDetail)).ObjectType.ToString.ToFriendlyName())
            End Get
        End Property

        ''' <summary>
        ''' Loaded only for GL, IC, LB and PI lines from their own id column. For MR lines, or any
        ''' other type, it keeps its default of 0.
        ''' </summary>
        Protected Shared ReadOnly _ObjectIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ObjectId)
        Public ReadOnly Property ObjectId As Integer
            Get
                Return GetProperty(_ObjectIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Filled from the account, product, staff, supplier or meter code column depending on the
        ''' line type.
        ''' </summary>
        Protected Shared ReadOnly _ObjectCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ObjectCode)
        <Display(Name:="Code"), SpellCheckerProperty(LookupList.None, False)>
        Public ReadOnly Property ObjectCode As String
            Get
                Return GetProperty(_ObjectCodeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Filled from the description column that matches the line type, in the same branches as
        ''' ObjectCode.
        ''' </summary>
        Protected Shared ReadOnly _ObjectDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ObjectDescription)
        <Display(Name:="Description"), SpellCheckerProperty(LookupList.None, False)>
        Public ReadOnly Property ObjectDescription As String
            Get
                Return GetProperty(_ObjectDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Built at read time from ObjectCode and ObjectDescription, so it follows whichever object
        ''' kind the line type chose.
        ''' </summary>
        <Display(Name:="Object Name")>
        Public ReadOnly Property ObjectName As String
            Get
                Return CommonCommands.FormatCodeAndDescription(ObjectCode, ObjectDescription)
            End Get
        End Property

        ''' <summary>
        ''' Loaded from ServiceActionLineTypeId before the Select in Child_Fetch, because that
        ''' Select reads Linetype to choose the object columns.
        ''' </summary>
        Protected Shared ReadOnly _LineType As PropertyInfo(Of ServiceLineType) = RegisterProperty(Of ServiceLineType)(Function(c) c.Linetype)
        Public ReadOnly Property Linetype As ServiceLineType
            Get
                Return GetProperty(_LineType)
            End Get
        End Property

        <SpellCheckerProperty(LookupList.None, False)>
        Public ReadOnly Property LineTypeName As String
            Get
                ' The "g" format writes the enum member name, or the number when the value has no
                ' named member; ToFriendlyName then reformats that text.
                Return String.Format("{0:g}", Linetype).ToFriendlyName
            End Get
        End Property

        ''' <summary>
        ''' Loaded from the Charge column, so it always equals Charge.
        ''' </summary>
        Protected Shared ReadOnly _ExtendedPriceProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.ExtendedPrice)
        <Display(Name:="ExtendedPrice")>
        Public ReadOnly Property ExtendedPrice As Decimal
            Get
                Return GetProperty(_ExtendedPriceProperty)
            End Get
        End Property

        ''' <summary>
        ''' The Display attribute here is attached to the shared field, not to the Reading property
        ''' below.
        ''' </summary>
        <Display(Name:="Reading")>
        Private Shared ReadOnly _ReadingProperty As PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.Reading)

        ''' <summary>
        ''' Only MR lines load a reading, through GetNullableDecimal. Other line types leave it
        ''' null.
        ''' </summary>
        Public ReadOnly Property Reading As Decimal?
            Get
                Return GetProperty(_ReadingProperty)
            End Get
        End Property

        <Display(Name:="ReadingDate")>
        Protected Shared ReadOnly _ReadingDateProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(c) c.ReadingDate)

        ''' <summary>
        ''' Loaded only for MR lines and may be null even then, because the column is read as
        ''' nullable.
        ''' </summary>
        Public ReadOnly Property ReadingDate As Date?
            Get
                Return GetProperty(_ReadingDateProperty)
            End Get
        End Property

#End Region

        ''' <summary>
        ''' The IEnquiryDetail members are implemented privately under suffixed names so they do not
        ''' clash with the public properties of the same name. Each simply forwards to its public
        ''' counterpart.
        ''' </summary>
        Private ReadOnly Property LineNumber1 As Integer Implements IEnquiryDetail.LineNumber
            Get
                Return LineNumber
            End Get
        End Property

        ''' <summary>
        ''' Widens the non-nullable TransactionType to the nullable type the interface expects. It
        ''' always carries a value here.
        ''' </summary>
        Private ReadOnly Property TransactionType1 As TransactionType? Implements IEnquiryDetail.TransactionType
            Get
                Return TransactionType
            End Get
        End Property

        Private ReadOnly Property TransactionId1 As Integer Implements IEnquiryDetail.TransactionId
            Get
                Return TransactionId
            End Get
        End Property

        ''' <summary>
        ''' Returning Nothing from a nullable enum property gives null, meaning no alternate
        ''' transaction.
        ''' </summary>
        Private ReadOnly Property AlternateTransactionType As TransactionType? Implements IEnquiryDetail.AlternateTransactionType
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Returning Nothing from an Integer property gives 0. The same applies to SourceOrderId
        ''' and SourceOrderLineId below.
        ''' </summary>
        Private ReadOnly Property AlternateTransactionId As Integer Implements IEnquiryDetail.AlternateTransactionId
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property ObjectType1 As ObjectType Implements IEnquiryDetail.ObjectType
            Get
                Return ObjectType
            End Get
        End Property

        Private ReadOnly Property ObjectId1 As Integer Implements IEnquiryDetail.ObjectId
            Get
                Return ObjectId
            End Get
        End Property

        Private ReadOnly Property AuditNo1 As String Implements IEnquiryDetail.AuditNo
            Get
                Return AuditNo
            End Get
        End Property

        ''' <summary>
        ''' This row type has no source order, so the interface receives 0.
        ''' </summary>
        Private ReadOnly Property SourceOrderId As Integer Implements IEnquiryDetail.SourceOrderId
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property SourceOrderLineId As Integer Implements IEnquiryDetail.SourceOrderLineId
            Get
                Return Nothing
            End Get
        End Property

#Region " Factory Methods "

        ''' <summary>
        ''' The reader must already be positioned on a row. DataPortal.FetchChild creates the
        ''' instance and passes the reader to the matching Child_Fetch overload. This method is
        ''' Friend, so only code in the same assembly, such as the list's fetch, calls it.
        ''' </summary>
        Friend Shared Function GetObject(edr As Core.Data.ExtendedSafeDataReader) As ServiceItemServiceActionLineInfo
            Return DataPortal.FetchChild(Of ServiceItemServiceActionLineInfo)(edr)
        End Function

#End Region

        ''' <summary>
        ''' Reads one row into the object. Linetype must be loaded before the Select, and both date
        ''' times must be loaded before the duration is formatted, because each later step reads
        ''' properties set by the earlier ones.
        ''' </summary>
        Private Overloads Sub Child_Fetch(edr As Core.Data.ExtendedSafeDataReader)
            ' A constant rather than a column: every row from this procedure is treated as a
            ' service action.
            LoadProperty(_TransactionTypeProperty, TransactionType.ServiceAction)
            LoadProperty(_TransactionIdProperty, edr.GetInteger("ServiceActionId"))
            LoadProperty(_TransactionNumberProperty, edr.GetString("ServiceActionNumber"))
            LoadProperty(_TransactionDateProperty, edr.GetDateTime("TransactionDate"))
            LoadProperty(_ReferenceProperty, edr.GetString("Reference"))
            LoadProperty(_IdProperty, edr.GetInteger("ServiceActionLineId"))
            LoadProperty(_LineNumberProperty, edr.GetInteger("LineNo"))
            LoadProperty(_NotesProperty, edr.GetString("Notes"))
            LoadProperty(_DescriptionProperty, edr.GetString("Description"))
            LoadProperty(_ExtendedPriceProperty, edr.GetDecimal("Charge"))
            LoadProperty(_TaxProperty, edr.GetDecimal("Tax"))
            LoadProperty(_AuditNoProperty, edr.GetString("AuditNo"))
            ' Converts the numeric ServiceActionLineTypeId column into ServiceLineType.
            LoadProperty(_LineType, edr.GetEnum(Of ServiceLineType)("ServiceActionLineTypeId"))

            ' Maps each line type to an object kind and its column set: GL to account columns, IC
            ' to product, LB to staff and PI to supplier. For any other value none of the object
            ' fields are loaded and they keep their defaults.
            Select Case Linetype
                Case Enumerations.ServiceLineType.GL
                    LoadProperty(_ObjectTypeProperty, ObjectType.Account)
                    LoadProperty(_ObjectIdProperty, edr.GetInteger("AccountId"))
                    LoadProperty(_ObjectCodeProperty, edr.GetString("AccountCode"))
                    LoadProperty(_ObjectDescriptionProperty, edr.GetString("AccountDescription"))
                Case Enumerations.ServiceLineType.IC
                    LoadProperty(_ObjectTypeProperty, ObjectType.Product)
                    LoadProperty(_ObjectIdProperty, edr.GetInteger("ProductId"))
                    LoadProperty(_ObjectCodeProperty, edr.GetString("ProductCode"))
                    LoadProperty(_ObjectDescriptionProperty, edr.GetString("ProductDescription"))
                Case Enumerations.ServiceLineType.LB
                    LoadProperty(_ObjectTypeProperty, ObjectType.Staff)
                    LoadProperty(_ObjectIdProperty, edr.GetInteger("StaffId"))
                    LoadProperty(_ObjectCodeProperty, edr.GetString("StaffCode"))
                    LoadProperty(_ObjectDescriptionProperty, edr.GetString("StaffDescription"))
                Case Enumerations.ServiceLineType.PI
                    LoadProperty(_ObjectTypeProperty, ObjectType.Supplier)
                    LoadProperty(_ObjectIdProperty, edr.GetInteger("SupplierId"))
                    LoadProperty(_ObjectCodeProperty, edr.GetString("SupplierCode"))
                    LoadProperty(_ObjectDescriptionProperty, edr.GetString("SupplierDescription"))
                ' Meter reading lines use ObjectType.None and load no ObjectId, only the meter
                ' code and description. They are the only lines that fill Reading and ReadingDate.
                Case Enumerations.ServiceLineType.MR
                    LoadProperty(_ObjectTypeProperty, ObjectType.None)
                    LoadProperty(_ObjectCodeProperty, edr.GetString("MeterCode"))
                    LoadProperty(_ObjectDescriptionProperty, edr.GetString("MeterDescription"))
                    LoadProperty(_ReadingProperty, edr.GetNullableDecimal("Reading"))
                    LoadProperty(_ReadingDateProperty, edr.GetNullableDateTime("ReadingDate"))
            End Select
            ' These loads run for every line type after the Select.
            LoadProperty(_TaxCodeProperty, edr.GetInteger("TaxCodeId"))
            LoadProperty(_TaxCodeCodeProperty, edr.GetString("TaxCodeCode"))
            LoadProperty(_TaxCodeDescriptionProperty, edr.GetString("TaxCodeDescription"))
            LoadProperty(_HasDocumentProperty, edr.GetBoolean("HasDocument"))
            LoadProperty(_StartDateTimeProperty, edr.GetNullableDateTime("StartDateTime"))
            LoadProperty(_EndDateTimeProperty, edr.GetNullableDateTime("EndDateTime"))
            ' The duration string is formatted as total hours, then two-digit minutes. For
            ' example, a start of 08:30 and an end at 10:15 the next day give a span of 1 day, 1
            ' hour and 45 minutes, so 1*24+1 = 25 and the result is "25:45". Seconds are dropped,
            ' not rounded.
            If (EndDateTime.HasValue) Then
                If (StartDateTime.HasValue) Then
                    Dim ts As TimeSpan = EndDateTime.Value.Subtract(StartDateTime.Value)
                    LoadProperty(_QuantityHoursMinutesProperty, String.Format("{0:0}:{1:00}", ts.Days * 24 + ts.Hours, ts.Minutes))
                End If
            End If
            ' The loads from here onwards do not depend on line type, so every row reads these
            ' columns whatever its type.
            LoadProperty(_QuantityProperty, edr.GetDecimal("Quantity"))
            LoadProperty(_UnitOfMeasureProperty, edr.GetInteger("UnitOfMeasureId"))
            LoadProperty(_UnitOfMeasureCodeProperty, edr.GetString("UnitOfMeasureCode"))
            LoadProperty(_UnitOfMeasureDescriptionProperty, edr.GetString("UnitOfMeasureDescription"))
            LoadProperty(_LocationProperty, edr.GetInteger("LocationId"))
            LoadProperty(_LocationCodeProperty, edr.GetString("LocationCode"))
            LoadProperty(_LocationDescriptionProperty, edr.GetString("LocationDescription"))
            LoadProperty(_UnitChargeProperty, edr.GetDecimal("UnitCharge"))
            LoadProperty(_ChargeProperty, edr.GetDecimal("Charge"))
            LoadProperty(_UnitCostProperty, edr.GetDecimal("UnitCost"))
            LoadProperty(_CostProperty, edr.GetDecimal("Cost"))
            LoadProperty(_LabourRateProperty, edr.GetInteger("LabourRateId"))
            LoadProperty(_LabourRateCodeProperty, edr.GetString("LabourRateCode"))
            LoadProperty(_LabourRateDescriptionProperty, edr.GetString("LabourRateDescription"))
            LoadProperty(_LabourTypeProperty, edr.GetInteger("LabourTypeId"))
            LoadProperty(_LabourTypeCodeProperty, edr.GetString("LabourTypeCode"))
            LoadProperty(_LabourTypeDescriptionProperty, edr.GetString("LabourTypeDescription"))
        End Sub

#End Region

    End Class

#End Region

#Region " ServiceItemServiceActionLineInfoList "

    ''' <summary>
    ''' Read-only collection of ServiceItemServiceActionLineInfo rows for one service item and date
    ''' range, filled only through the data portal.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class ServiceItemServiceActionLineInfoList
        Inherits CalvefenReadOnlyListBase(Of ServiceItemServiceActionLineInfoList, ServiceItemServiceActionLineInfo)

#Region " Business Methods "

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' The private constructor leaves the data portal, through GetList, as the only way to
        ''' create a list.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Packs the service item id and date range into ServiceItemTransactionViewCriteria.
        ''' DataPortal.Fetch creates the list and runs the DataPortal_Fetch overload that takes this
        ''' criteria type.
        ''' </summary>
        Friend Shared Function GetList(ServiceItemId As Integer, startDate As Date, endDate As Date) As ServiceItemServiceActionLineInfoList
            Return DataPortal.Fetch(Of ServiceItemServiceActionLineInfoList)(
                New ServiceItemTransactionViewCriteria(ServiceItemId, startDate, endDate))
        End Function

        ''' <summary>
        ''' Runs the history stored procedure and adds one child per returned row. When no rows come
        ''' back, the result is an empty list.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(criteria As ServiceItemTransactionViewCriteria)

            ' A CSLA read-only list refuses Add while IsReadOnly is True, so the lock is lifted
            ' for loading. List change events are switched off so no event fires for each added
            ' row.
            IsReadOnly = False
            RaiseListChangedEvents = False

            ' Both the company connection manager and the command are disposed when the block
            ' ends, so the connection is released after the rows are read.
            Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform),
                  cm As SqlClient.SqlCommand = cn.Connection.CreateCommand

                cm.CommandType = CommandType.StoredProcedure
                ' The three parameters are passed straight from the criteria, and their names must
                ' match the stored procedure's parameters.
                cm.CommandText = "[sv].[getServiceItemServiceActionLineHistory]"
                cm.Parameters.AddWithValue("@ServiceItemId", criteria.ServiceItemId)
                cm.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                cm.Parameters.AddWithValue("@EndDate", criteria.EndDate)

                ' Each Read moves to the next row, and GetObject reads that current row into a new
                ' child.
                Using edr As New ExtendedSafeDataReader(cm.ExecuteReader)
                    While edr.Read
                        Me.Add(ServiceItemServiceActionLineInfo.GetObject(edr))
                    End While
                End Using
            End Using

            ' Locks the list again and restores change notification once loading is complete, so
            ' callers receive a list they cannot modify.
            IsReadOnly = True
            RaiseListChangedEvents = True

        End Sub

#End Region

    End Class

#End Region

    ''' <summary>
    ''' Timesheet history for service items. Its constructor presets the object type, so the base
    ''' TimesheetHistory works with ServiceItem without the caller setting it.
    ''' </summary>
    Public Class ServiceItemTimeSheetHistory
        Inherits TimesheetHistory(Of ServiceItemTimeSheetHistory)


        Public Sub New()
            ' Goes through the overridable property, which stores the value in _ObjectTypeId.
            ObjectTypeId = ObjectType.ServiceItem
        End Sub

        ''' <summary>
        ''' Backing store for the ObjectTypeId override. It stays writable, so a caller can replace
        ''' the ServiceItem value set by the constructor.
        ''' </summary>
        Private _ObjectTypeId As ObjectType
        Public Overrides Property ObjectTypeId As ObjectType
            Get
                Return _ObjectTypeId
            End Get
            Set(value As ObjectType)
                _ObjectTypeId = value
            End Set
        End Property


    End Class

End Namespace
