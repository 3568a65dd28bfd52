' Holds one read-only service action line, loaded from a single data reader row and exposed both
' through its own properties and through two interfaces, one for transaction-line viewing and one
' for enquiry detail. GetObject passes the reader to the data portal, which runs Child_Fetch to
' fill every stored value. Child_Fetch first reads the columns every line shares, then uses the
' line type to choose which account, product, staff, supplier or meter columns supply the
' referenced object. When both a start and an end time are present, it also derives an
' hours:minutes text from them. Several display names are not stored and are worked out on each
' read, either by joining a code with its description or by turning an enum name into a friendly
' name.
Imports Csla
Imports Calvefen.Vision.Platform.Commands
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Service.Enquiry

    ''' <summary>
    ''' Serializable so the data portal can carry the object between tiers. Every value is set once
    ''' in Child_Fetch through LoadProperty, and no property has a setter, so the data cannot change
    ''' after the fetch.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class ServiceModelServiceActionLineInfo
        Inherits CalvefenReadOnlyBase(Of ServiceModelServiceActionLineInfo)
        Implements ITransactionLineViewerInfo, IEnquiryDetail


#Region " Business Methods "

        ''' <summary>
        ''' Holds the ServiceActionLineId column. Through the viewer interface the same value is
        ''' published as TransactionLineId, so that viewer treats the line's own key as the
        ''' transaction line key.
        ''' </summary>
        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id As Integer Implements ITransactionLineViewerInfo.TransactionLineId
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Protected Shared ReadOnly _AuditNoProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AuditNo)
        ''' <summary>
        ''' Shadows hides any base member with the same name. The value comes from the AuditNo
        ''' column, and IEnquiryDetail.AuditNo returns it as well.
        ''' </summary>
        Public Shadows ReadOnly Property AuditNo As String
            Get
                Return GetProperty(_AuditNoProperty)
            End Get
        End Property

        ''' <summary>
        ''' Child_Fetch loads the constant ServiceAction here, not a reader column, so every fetched
        ''' line reports that type.
        ''' </summary>
        Protected Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(c) c.TransactionType)
        Public Shadows ReadOnly Property TransactionType As TransactionType Implements ITransactionLineViewerInfo.TransactionType
            Get
                Return GetProperty(_TransactionTypeProperty)
            End Get
        End Property

        ''' <summary>
        ''' The registered slot is never loaded. Instead, the getter rebuilds the name from
        ''' TransactionType on each read, so the two values cannot drift apart.
        ''' </summary>
        Protected Shared ReadOnly _TransactionTypeNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionTypeName)
        Public ReadOnly Property TransactionTypeName As String Implements ITransactionLineViewerInfo.TransactionTypeName
            Get
                Return TransactionType.ToString.ToFriendlyName
            End Get
        End Property

        ''' <summary>
        ''' Holds the ServiceActionId column, the key of the parent action. It is returned under the
        ''' TransactionId member of both interfaces.
        ''' </summary>
        Protected Shared ReadOnly _TransactionIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TransactionId)
        Public Shadows ReadOnly Property TransactionId As Integer Implements ITransactionLineViewerInfo.TransactionId
            Get
                Return GetProperty(_TransactionIdProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionNumber)
        Public ReadOnly Property TransactionNumber As String
            Get
                Return GetProperty(_TransactionNumberProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.TransactionDate)
        Public ReadOnly Property TransactionDate As DateTime
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
        Public ReadOnly Property Reference As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
        End Property

        ''' <summary>
        ''' Holds the LineNo column. IEnquiryDetail.LineNumber forwards to this property.
        ''' </summary>
        Protected Shared ReadOnly _LineNumberProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.LineNumber)
        Public ReadOnly Property LineNumber As Integer
            Get
                Return GetProperty(_LineNumberProperty)
            End Get
        End Property

        Protected Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)
        Public ReadOnly Property Notes As String
            Get
                Return GetProperty(_NotesProperty)
            End Get
        End Property


        Protected Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Public ReadOnly Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property


        ''' <summary>
        ''' Read directly from the Quantity column. It is not calculated from the start and end
        ''' times, so it can differ from QuantityHoursMinutes.
        ''' </summary>
        Protected Shared ReadOnly _QuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Quantity)
        Public ReadOnly Property Quantity As Decimal
            Get
                Return GetProperty(_QuantityProperty)
            End Get
        End Property

        ''' <summary>
        ''' Stays at its default unless both StartDateTime and EndDateTime have values when
        ''' Child_Fetch runs. In that case it holds total hours and two-digit minutes, for example
        ''' "25:45".
        ''' </summary>
        Protected Shared ReadOnly _QuantityHoursMinutesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.QuantityHoursMinutes)
        Public ReadOnly Property QuantityHoursMinutes As String
            Get
                Return GetProperty(_QuantityHoursMinutesProperty)
            End Get
        End Property

        ''' <summary>
        ''' Nullable: a database null leaves this without a value, which then stops the
        ''' hours:minutes text from being built.
        ''' </summary>
        Protected Shared ReadOnly _StartDateTimeProperty As PropertyInfo(Of Nullable(Of DateTime)) = RegisterProperty(Of Nullable(Of DateTime))(Function(c) c.StartDateTime)
        Public ReadOnly Property StartDateTime As Nullable(Of DateTime)
            Get
                Return GetProperty(_StartDateTimeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _EndDateTimeProperty As PropertyInfo(Of Nullable(Of DateTime)) = RegisterProperty(Of Nullable(Of DateTime))(Function(c) c.EndDateTime)
        Public ReadOnly Property EndDateTime As Nullable(Of DateTime)
            Get
                Return GetProperty(_EndDateTimeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Holds the LabourRateId key. LabourRateCode and LabourRateDescription hold the matching
        ''' text columns.
        ''' </summary>
        Protected Shared ReadOnly _LabourRateProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.LabourRate)
        Public ReadOnly Property LabourRate As Integer
            Get
                Return GetProperty(_LabourRateProperty)
            End Get
        End Property

        Protected Shared ReadOnly _LabourRateCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LabourRateCode)
        Public ReadOnly Property LabourRateCode As String
            Get
                Return GetProperty(_LabourRateCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _LabourRateDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LabourRateDescription)
        Public ReadOnly Property LabourRateDescription As String
            Get
                Return GetProperty(_LabourRateDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Computed on each read by passing the code and the description to
        ''' CommonCommands.FormatCodeAndDescription. Nothing is stored, so it always follows those
        ''' two properties.
        ''' </summary>
        Public ReadOnly Property LabourRateName As String
            Get
                Return CommonCommands.FormatCodeAndDescription(LabourRateCode, LabourRateDescription)
            End Get
        End Property

        Protected Shared ReadOnly _LabourTypeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.LabourType)
        Public ReadOnly Property LabourType As Integer
            Get
                Return GetProperty(_LabourTypeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _LabourTypeCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LabourTypeCode)
        Public ReadOnly Property LabourTypeCode As String
            Get
                Return GetProperty(_LabourTypeCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _LabourTypeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LabourTypeDescription)
        Public ReadOnly Property LabourTypeDescription As String
            Get
                Return GetProperty(_LabourTypeDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Joins the labour type code and description the same way as LabourRateName.
        ''' </summary>
        Public ReadOnly Property LabourTypeName As String
            Get
                Return CommonCommands.FormatCodeAndDescription(LabourTypeCode, LabourTypeDescription)
            End Get
        End Property

        Protected Shared ReadOnly _UnitOfMeasureProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.UnitOfMeasure)
        Public ReadOnly Property UnitOfMeasure As Integer
            Get
                Return GetProperty(_UnitOfMeasureProperty)
            End Get
        End Property

        Protected Shared ReadOnly _UnitOfMeasureCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.UnitOfMeasureCode)
        Public ReadOnly Property UnitOfMeasureCode As String
            Get
                Return GetProperty(_UnitOfMeasureCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _UnitOfMeasureDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.UnitOfMeasureDescription)
        Public ReadOnly Property UnitOfMeasureDescription As String
            Get
                Return GetProperty(_UnitOfMeasureDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Unit of measure code and description joined through the shared formatter.
        ''' </summary>
        Public ReadOnly Property UnitOfMeasureName As String
            Get
                Return CommonCommands.FormatCodeAndDescription(UnitOfMeasureCode, UnitOfMeasureDescription)
            End Get
        End Property

        Protected Shared ReadOnly _LocationProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Location)
        Public ReadOnly Property Location As Integer
            Get
                Return GetProperty(_LocationProperty)
            End Get
        End Property

        Protected Shared ReadOnly _LocationCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LocationCode)
        Public ReadOnly Property LocationCode As String
            Get
                Return GetProperty(_LocationCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _LocationDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LocationDescription)
        Public ReadOnly Property LocationDescription As String
            Get
                Return GetProperty(_LocationDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Location code and description joined through the shared formatter.
        ''' </summary>
        Public ReadOnly Property LocationName As String
            Get
                Return CommonCommands.FormatCodeAndDescription(LocationCode, LocationDescription)
            End Get
        End Property


        Protected Shared ReadOnly _UnitChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.UnitCharge)
        Public ReadOnly Property UnitCharge As Decimal
            Get
                Return GetProperty(_UnitChargeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Reads the same Charge column as ExtendedPrice, so right after a fetch the two hold equal
        ''' values.
        ''' </summary>
        Protected Shared ReadOnly _ChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Charge)
        Public ReadOnly Property Charge As Decimal
            Get
                Return GetProperty(_ChargeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _CostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Cost)
        Public ReadOnly Property Cost As Decimal
            Get
                Return GetProperty(_CostProperty)
            End Get
        End Property

        Protected Shared ReadOnly _UnitCostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.UnitCost)
        Public ReadOnly Property UnitCost As Decimal
            Get
                Return GetProperty(_UnitCostProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TaxProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Tax)
        Public ReadOnly Property Tax As Decimal
            Get
                Return GetProperty(_TaxProperty)
            End Get
        End Property

        ''' <summary>
        ''' Holds the TaxCodeId key. TaxCodeCode holds the code text, despite the doubled name.
        ''' </summary>
        Protected Shared ReadOnly _TaxCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TaxCode)
        Public ReadOnly Property TaxCode As Integer
            Get
                Return GetProperty(_TaxCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TaxCodeCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TaxCodeCode)
        Public ReadOnly Property TaxCodeCode As String
            Get
                Return GetProperty(_TaxCodeCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TaxCodeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TaxCodeDescription)
        Public ReadOnly Property TaxCodeDescription As String
            Get
                Return GetProperty(_TaxCodeDescriptionProperty)
            End Get
        End Property

        Protected Shared ReadOnly _CreatedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CreatedBy)
        Public ReadOnly Property CreatedBy As String
            Get
                Return GetProperty(_CreatedByProperty)
            End Get
        End Property

        Protected Shared ReadOnly _CreatedOnProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.CreatedOn)
        Public ReadOnly Property CreatedOn As DateTime
            Get
                Return GetProperty(_CreatedOnProperty)
            End Get
        End Property

        Protected Shared ReadOnly _LastModifiedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LastModifiedBy)
        Public ReadOnly Property LastModifiedBy As String
            Get
                Return GetProperty(_LastModifiedByProperty)
            End Get
        End Property

        Protected Shared ReadOnly _LastModifiedOnProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.LastModifiedOn)
        Public ReadOnly Property LastModifiedOn As DateTime
            Get
                Return GetProperty(_LastModifiedOnProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets a value that indicates if this item has related document proof
        ''' </summary>
        Protected Shared ReadOnly _HasDocumentProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.HasDocument)
        Public ReadOnly Property HasDocument As Boolean
            Get
                Return GetProperty(_HasDocumentProperty)
            End Get
        End Property

        ''' <summary>
        ''' Child_Fetch sets this from the line type: Account for GL, Product for IC, Staff for LB,
        ''' Supplier for PI, and None for MR. Any other line type leaves it at the enum's default.
        ''' </summary>
        Protected Shared ReadOnly _ObjectTypeProperty As PropertyInfo(Of ObjectType) = RegisterProperty(Of ObjectType)(Function(c) c.ObjectType)
        Public ReadOnly Property ObjectType As ObjectType
            Get
                Return GetProperty(_ObjectTypeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Registered under the name TypeName but never loaded. The getter derives the text from
        ''' ObjectType on each read.
        ''' </summary>
        Protected Shared ReadOnly _ObjectTypeNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TypeName)
        Public ReadOnly Property TypeName As String
            Get
                Return Me.ObjectType.ToString.ToFriendlyName
            End Get
        End Property

        ''' <summary>
        ''' Stays 0 for meter reading lines, and for any line type the Select Case does not handle,
        ''' because only the GL, IC, LB and PI branches load it.
        ''' </summary>
        Protected Shared ReadOnly _ObjectIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ObjectId)
        Public ReadOnly Property ObjectId As Integer
            Get
                Return GetProperty(_ObjectIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Filled from whichever code column matches the line type, for example AccountCode for GL
        ''' or MeterCode for MR.
        ''' </summary>
        Protected Shared ReadOnly _ObjectCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ObjectCode)
        Public ReadOnly Property ObjectCode As String
            Get
                Return GetProperty(_ObjectCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ObjectDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ObjectDescription)
        Public ReadOnly Property ObjectDescription As String
            Get
                Return GetProperty(_ObjectDescriptionProperty)
            End Get
        End Property


        ''' <summary>
        ''' Joins ObjectCode and ObjectDescription. For an MR line this gives the meter's code and
        ''' description.
        ''' </summary>
        Public ReadOnly Property ObjectName As String
            Get
                Return CommonCommands.FormatCodeAndDescription(ObjectCode, ObjectDescription)
            End Get
        End Property

        ''' <summary>
        ''' Filled from the ServiceActionLineTypeId column through GetEnum. Child_Fetch loads it
        ''' before its Select Case, because the branch is chosen by reading this property.
        ''' </summary>
        Protected Shared ReadOnly _LineType As PropertyInfo(Of ServiceLineType) = RegisterProperty(Of ServiceLineType)(Function(c) c.Linetype)
        Public ReadOnly Property Linetype As ServiceLineType
            Get
                Return GetProperty(_LineType)
            End Get
        End Property

        Public ReadOnly Property LineTypeName As String
            Get
                ' The "g" format gives the enum member's name, for example "GL" for
                ' ServiceLineType.GL, and that text is then passed through ToFriendlyName.
                Return String.Format("{0:g}", Me.Linetype).ToFriendlyName
            End Get
        End Property


        ''' <summary>
        ''' Loaded from the Charge column, the same source as Charge.
        ''' </summary>
        Protected Shared ReadOnly _ExtendedPriceProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.ExtendedPrice)
        Public ReadOnly Property ExtendedPrice As Decimal
            Get
                Return GetProperty(_ExtendedPriceProperty)
            End Get
        End Property

        ''' <summary>
        ''' Private, unlike its neighbours, and loaded only in the MR branch. For every other line
        ''' type it stays without a value.
        ''' </summary>
        Private Shared ReadOnly _ReadingProperty As PropertyInfo(Of Nullable(Of Decimal)) = RegisterProperty(Of Nullable(Of Decimal))(Function(c) c.Reading)
        Public ReadOnly Property Reading As Nullable(Of Decimal)
            Get
                Return GetProperty(_ReadingProperty)
            End Get
        End Property

        ''' <summary>
        ''' Also loaded only for MR lines, from a nullable column.
        ''' </summary>
        Protected Shared ReadOnly _ReadingDateProperty As PropertyInfo(Of Nullable(Of DateTime)) = RegisterProperty(Of Nullable(Of DateTime))(Function(c) c.ReadingDate)
        Public ReadOnly Property ReadingDate As Nullable(Of DateTime)
            Get
                Return GetProperty(_ReadingDateProperty)
            End Get
        End Property

        ''' <summary>
        ''' The IEnquiryDetail members below are private explicit implementations, so they can be
        ''' reached only through the interface. Each one forwards to a public property or returns a
        ''' fixed value.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_LineNumber As Integer Implements IEnquiryDetail.LineNumber
            Get
                Return LineNumber
            End Get
        End Property

        ''' <summary>
        ''' Widens the non-nullable TransactionType into the nullable type the interface expects.
        ''' For a fetched line it always holds ServiceAction.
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
        ''' A service action line has no alternate transaction here, so the type is Nothing and the
        ''' id below is 0.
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
        ''' No source order is linked, so both the order id and the order line id are reported as 0.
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

#Region "Factory Methods"

        ''' <summary>
        ''' Expects a reader already positioned on a row. FetchChild runs Child_Fetch on that row in
        ''' the same process, and the caller keeps ownership of the reader and of moving it forward.
        ''' </summary>
        Friend Shared Function GetObject(edr As ExtendedSafeDataReader) As ServiceModelServiceActionLineInfo
            Return DataPortal.FetchChild(Of ServiceModelServiceActionLineInfo)(edr)
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Reads the current row into this object. Columns are read by name, so the query must
        ''' return every column used below, including the unused branch columns for a line of a
        ''' different type.
        ''' </summary>
        Private Sub Child_Fetch(edr As ExtendedSafeDataReader)

            ' Fixed value, not read from the reader, because this class only represents service
            ' action lines.
            LoadProperty(_TransactionTypeProperty, TransactionType.ServiceAction)
            LoadProperty(_TransactionIdProperty, edr.GetInteger("ServiceActionId"))
            LoadProperty(_TransactionNumberProperty, edr.GetString("ServiceActionNumber"))
            LoadProperty(_TransactionDateProperty, edr.GetDateTime("TransactionDate"))
            LoadProperty(_ReferenceProperty, edr.GetString("Reference"))
            LoadProperty(_IdProperty, edr.GetInteger("ServiceActionLineId"))
            LoadProperty(_LineNumberProperty, edr.GetInteger("LineNo"))
            LoadProperty(_NotesProperty, edr.GetString("Notes"))
            LoadProperty(_DescriptionProperty, edr.GetString("Description"))
            ' ExtendedPrice comes from the Charge column, which is read again for Charge further
            ' down.
            LoadProperty(_ExtendedPriceProperty, edr.GetDecimal("Charge"))
            LoadProperty(_TaxProperty, edr.GetDecimal("Tax"))
            LoadProperty(_AuditNoProperty, edr.GetString("AuditNo"))
            LoadProperty(_LineType, edr.GetEnum(Of ServiceLineType)("ServiceActionLineTypeId"))

            ' Picks the source columns for the referenced object. A line type without a branch
            ' here leaves the object type, id, code and description at their defaults.
            Select Case Linetype
                Case ServiceLineType.GL
                    LoadProperty(_ObjectTypeProperty, Core.Enumerations.ObjectType.Account)
                    LoadProperty(_ObjectIdProperty, edr.GetInteger("AccountId"))
                    LoadProperty(_ObjectCodeProperty, edr.GetString("AccountCode"))
                    LoadProperty(_ObjectDescriptionProperty, edr.GetString("AccountDescription"))
                Case ServiceLineType.IC
                    LoadProperty(_ObjectTypeProperty, Core.Enumerations.ObjectType.Product)
                    LoadProperty(_ObjectIdProperty, edr.GetInteger("ProductId"))
                    LoadProperty(_ObjectCodeProperty, edr.GetString("ProductCode"))
                    LoadProperty(_ObjectDescriptionProperty, edr.GetString("ProductDescription"))
                Case ServiceLineType.LB
                    LoadProperty(_ObjectTypeProperty, Core.Enumerations.ObjectType.Staff)
                    LoadProperty(_ObjectIdProperty, edr.GetInteger("StaffId"))
                    LoadProperty(_ObjectCodeProperty, edr.GetString("StaffCode"))
                    LoadProperty(_ObjectDescriptionProperty, edr.GetString("StaffDescription"))
                Case ServiceLineType.PI
                    LoadProperty(_ObjectTypeProperty, Core.Enumerations.ObjectType.Supplier)
                    LoadProperty(_ObjectIdProperty, edr.GetInteger("SupplierId"))
                    LoadProperty(_ObjectCodeProperty, edr.GetString("SupplierCode"))
                    LoadProperty(_ObjectDescriptionProperty, edr.GetString("SupplierDescription"))
                ' ObjectId is left at 0 here.
                Case ServiceLineType.MR
                    'a meter reading has no object ID but has a reading and date
                    LoadProperty(_ObjectTypeProperty, Core.Enumerations.ObjectType.None)
                    LoadProperty(_ObjectCodeProperty, edr.GetString("MeterCode"))
                    LoadProperty(_ObjectDescriptionProperty, edr.GetString("MeterDescription"))
                    LoadProperty(_ReadingProperty, edr.GetNullableDecimal("Reading"))
                    LoadProperty(_ReadingDateProperty, edr.GetNullableDateTime("ReadingDate"))
            End Select

            'load tax code
            LoadProperty(_TaxCodeProperty, edr.GetInteger("TaxCodeId"))
            ' The tax values are loaded for every line type, after the type-specific block.
            LoadProperty(_TaxCodeCodeProperty, edr.GetString("TaxCodeCode"))
            LoadProperty(_TaxCodeDescriptionProperty, edr.GetString("TaxCodeDescription"))
            LoadProperty(_HasDocumentProperty, edr.GetBoolean("HasDocument"))
            ' Both times must be loaded before the check below, because that check reads them back
            ' through the public properties.
            LoadProperty(_StartDateTimeProperty, edr.GetNullableDateTime("StartDateTime"))
            LoadProperty(_EndDateTimeProperty, edr.GetNullableDateTime("EndDateTime"))

            ' Worked example: a start of 08:30 and an end of 10:15 on the next day give a span of
            ' 1 day, 1 hour and 45 minutes, so the hours are 1*24+1 = 25 and the text is "25:45".
            ' Seconds are dropped.
            If EndDateTime.HasValue AndAlso StartDateTime.HasValue Then
                Dim ts = EndDateTime.Value.Subtract(StartDateTime.Value)
                ' "{0:0}" prints the hours with no padding and "{1:00}" pads the minutes to two
                ' digits, so 2 hours 5 minutes becomes "2:05".
                LoadProperty(_QuantityHoursMinutesProperty, String.Format("{0:0}:{1:00}", (ts.Days * 24) + ts.Hours, ts.Minutes))
            End If

            ' The quantity is read from its own column and is not recalculated from the time span
            ' above.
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
            ' The labour rate and labour type keys and texts are loaded for every line type, not
            ' only for labour lines.
            LoadProperty(_LabourRateProperty, edr.GetInteger("LabourRateId"))
            LoadProperty(_LabourRateCodeProperty, edr.GetString("LabourRateCode"))
            LoadProperty(_LabourRateDescriptionProperty, edr.GetString("LabourRateDescription"))
            LoadProperty(_LabourTypeProperty, edr.GetInteger("LabourTypeId"))
            LoadProperty(_LabourTypeCodeProperty, edr.GetString("LabourTypeCode"))
            LoadProperty(_LabourTypeDescriptionProperty, edr.GetString("LabourTypeDescription"))

        End Sub
#End Region

    End Class

End Namespace
