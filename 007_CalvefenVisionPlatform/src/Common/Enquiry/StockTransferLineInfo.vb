' Holds one read-only stock transfer line, filled from the data reader row the parent list is
' currently on. Child_Fetch copies each column into a field and computes a signed BaseQuantity
' from the transfer type. The enquiry object type passed down from the list is kept as
' EnquiryType. That type decides which related object, Job, Product or StructuredProduct, the
' IEnquiryDetail members point to. The same fields are exposed through ITransactionLineViewerInfo
' for the transaction viewer.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Core.Data

Namespace Common.Enquiry

    <Serializable()> _
    Partial Public Class StockTransferLineInfo
        Inherits Core.CalvefenReadOnlyBase(Of StockTransferLineInfo)
        Implements ITransactionLineViewerInfo, IEnquiryDetail

#Region " ReadOnlyBase Generated DataAccess Region"

#Region " Business Properties & Methods "

#Region " Properties "

        Private _Id As Integer
        ''' <summary>
        ''' Serves as the viewer's TransactionLineId; it is loaded from the TransferLineId column.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer Implements ITransactionLineViewerInfo.TransactionLineId
            Get
                Return _Id
            End Get
        End Property

        Private _TransactionId As Integer
        ''' <summary>
        ''' Loaded from the TransferId column and also returned as IEnquiryDetail.TransactionId.
        ''' </summary>
        Public ReadOnly Property TransactionId() As Integer Implements ITransactionLineViewerInfo.TransactionId
            Get
                Return _TransactionId
            End Get
        End Property

        Protected Shared ReadOnly _ObjectTypeProperty As Enumerations.ObjectType
        ''' <summary>
        ''' Fixed at StockTransfer for every line; no column is read for it.
        ''' </summary>
        Public ReadOnly Property TransactionType() As TransactionType Implements ITransactionLineViewerInfo.TransactionType
            Get
                Return TransactionType.StockTransfer
            End Get
        End Property

        Public ReadOnly Property TransactionTypeName() As String Implements ITransactionLineViewerInfo.TransactionTypeName
            Get
                ' Built from the enum member's name through the ToFriendlyName extension, so
                ' renaming the enum member changes the displayed text.
                Return TransactionType.ToString.ToFriendlyName
            End Get
        End Property

        Private _TransactionNumber As String
        Public ReadOnly Property TransactionNumber() As String
            Get
                Return _TransactionNumber
            End Get
        End Property

        Private _TransactionDate As DateTime
        Public ReadOnly Property TransactionDate() As DateTime
            Get
                Return _TransactionDate
            End Get
        End Property

        ''' <summary>
        ''' Display text read from the TransferType column; the sign and mapping logic uses
        ''' TransferTypeId instead.
        ''' </summary>
        Private _TransferType As String
        Public ReadOnly Property TransferType() As String
            Get
                Return _TransferType
            End Get
        End Property

        Private _Description As String
        Public ReadOnly Property Description() As String
            Get
                Return _Description
            End Get
        End Property

        Private _AuditNo As String
        Public ReadOnly Property AuditNo() As String
            Get
                Return _AuditNo
            End Get
        End Property

        Private _HasDocument As Boolean
        Public ReadOnly Property HasDocument() As Boolean
            Get
                Return _HasDocument
            End Get
        End Property

        Private _LineNo As Integer
        Public ReadOnly Property LineNo() As Integer
            Get
                Return _LineNo
            End Get
        End Property

        Private _ProductCode As String
        Public ReadOnly Property ProductCode() As String
            Get
                Return _ProductCode
            End Get
        End Property

        Private _ProductDescription As String
        Public ReadOnly Property ProductDescription() As String
            Get
                Return _ProductDescription
            End Get
        End Property

        Private _UnitOfMeasureCode As String
        Public ReadOnly Property UnitOfMeasureCode() As String
            Get
                Return _UnitOfMeasureCode
            End Get
        End Property

        Private _UnitOfMeasureDescription As String
        Public ReadOnly Property UnitOfMeasureDescription() As String
            Get
                Return _UnitOfMeasureDescription
            End Get
        End Property

        Private _CostCategoryCode As String
        Public ReadOnly Property CostCategoryCode() As String
            Get
                Return _CostCategoryCode
            End Get
        End Property

        Private _CostCategoryDescription As String
        Public ReadOnly Property CostCategoryDescription() As String
            Get
                Return _CostCategoryDescription
            End Get
        End Property

        Private _CostCentreCode As String
        Public ReadOnly Property CostCentreCode() As String
            Get
                Return _CostCentreCode
            End Get
        End Property

        Private _CostCentreDescription As String
        Public ReadOnly Property CostCentreDescription() As String
            Get
                Return _CostCentreDescription
            End Get
        End Property

        Private _StageCode As String
        Public ReadOnly Property StageCode() As String
            Get
                Return _StageCode
            End Get
        End Property

        Private _StageDescription As String
        Public ReadOnly Property StageDescription() As String
            Get
                Return _StageDescription
            End Get
        End Property

        ''' <summary>
        ''' The quantity as stored on the line, in the line's unit of measure and without sign
        ''' adjustment.
        ''' </summary>
        Private _Quantity As Decimal
        Public ReadOnly Property Quantity() As Decimal
            Get
                Return _Quantity
            End Get
        End Property

        ''' <summary>
        ''' Not read from a column; Child_Fetch derives it from Quantity, the transfer direction and
        ''' the UnitOfMeasureFactor column.
        ''' </summary>
        Private _BaseQuantity As Decimal
        Public ReadOnly Property BaseQuantity() As Decimal
            Get
                Return _BaseQuantity
            End Get
        End Property

        Private _UnitCost As Decimal
        Public ReadOnly Property UnitCost() As Decimal
            Get
                Return _UnitCost
            End Get
        End Property

        Private _Cost As Decimal
        Public ReadOnly Property Cost() As Decimal
            Get
                Return _Cost
            End Get
        End Property

        Private _Charge As Decimal
        Public ReadOnly Property Charge() As Decimal
            Get
                Return _Charge
            End Get
        End Property

        Private _TotalCost As Decimal
        Public ReadOnly Property TotalCost() As Decimal
            Get
                Return _TotalCost
            End Get
        End Property

        Private _TotalCharge As Decimal
        Public ReadOnly Property TotalCharge() As Decimal
            Get
                Return _TotalCharge
            End Get
        End Property

        Private _FromCode As String
        Public ReadOnly Property FromCode() As String
            Get
                Return _FromCode
            End Get
        End Property

        Private _FromDescription As String
        Public ReadOnly Property FromDescription() As String
            Get
                Return _FromDescription
            End Get
        End Property

        Private _ToCode As String
        Public ReadOnly Property ToCode() As String
            Get
                Return _ToCode
            End Get
        End Property

        Private _ToDescription As String
        Public ReadOnly Property ToDescription() As String
            Get
                Return _ToDescription
            End Get
        End Property

        Private _LocationCode As String
        Public ReadOnly Property LocationCode() As String
            Get
                Return _LocationCode
            End Get
        End Property

        Private _LocationDescription As String
        Public ReadOnly Property LocationDescription() As String
            Get
                Return _LocationDescription
            End Get
        End Property

        Private _LastModifiedBy As String
        Public ReadOnly Property LastModifiedBy() As String
            Get
                Return _LastModifiedBy
            End Get
        End Property

        Private _LastModifiedOn As DateTime
        Public ReadOnly Property LastModifiedOn() As DateTime
            Get
                Return _LastModifiedOn
            End Get
        End Property

        Private _CreatedBy As String
        Public ReadOnly Property CreatedBy() As String
            Get
                Return _CreatedBy
            End Get
        End Property

        Private _CreatedOn As DateTime
        Public ReadOnly Property CreatedOn() As DateTime
            Get
                Return _CreatedOn
            End Get
        End Property

        Private _Notes As String
        Public ReadOnly Property Notes() As String
            Get
                Return _Notes
            End Get
        End Property

        ''' <summary>
        ''' Not a row column: it is the object type the whole list was fetched for, handed in by the
        ''' list through GetObject.
        ''' </summary>
        Private _EnquiryType As ObjectType
        Public ReadOnly Property EnquiryType() As ObjectType
            Get
                Return _EnquiryType
            End Get
        End Property

        Private _ProductId As Integer
        Public ReadOnly Property ProductId() As Integer
            Get
                Return _ProductId
            End Get
        End Property

        Private _JobId As Integer
        Public ReadOnly Property JobId() As Integer
            Get
                Return _JobId
            End Get
        End Property

        ''' <summary>
        ''' Compared against Enumerations.TransferType both when the BaseQuantity sign is chosen and
        ''' in the IEnquiryDetail mappings.
        ''' </summary>
        Private _TransferTypeId As Integer
        Public ReadOnly Property TransferTypeId() As Integer
            Get
                Return _TransferTypeId
            End Get
        End Property


#End Region

#Region " iEnquiry Detail "

        ''' <summary>
        ''' Exposes LineNo under the IEnquiryDetail name; the Private accessor keeps it off the
        ''' class's public surface.
        ''' </summary>
        Private ReadOnly Property iEnquiryLineItem_LineNumber() As Integer Implements IEnquiryDetail.LineNumber
            Get
                Return LineNo
            End Get
        End Property


        ''' <summary>
        ''' Always StockTransfer, wrapped in a nullable so the interface can also carry no value.
        ''' </summary>
        Private ReadOnly Property iEnquiryLineItem_TransactionType() As Enumerations.TransactionType? Implements IEnquiryDetail.TransactionType
            Get
                Return TransactionType.StockTransfer
            End Get
        End Property

        Private ReadOnly Property iEnquiryLineItem_TransactionId() As Integer Implements IEnquiryDetail.TransactionId
            Get
                Return TransactionId
            End Get
        End Property

        Private ReadOnly Property iEnquiryLineItem_AlternateTransactionType() As Enumerations.TransactionType? Implements IEnquiryDetail.AlternateTransactionType
            Get
                ' Returning Nothing gives a nullable with no value, meaning the line has no
                ' alternate transaction type.
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property iEnquiryLineItem_AlternateTransactionId() As Integer Implements IEnquiryDetail.AlternateTransactionId
            Get
                ' Nothing converted to Integer is 0, so the alternate transaction id is always 0.
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property iEnquiryLineItem_ObjectId() As Integer Implements IEnquiryDetail.ObjectId
            Get
                ' Must stay in step with the ObjectType mapping below, because the two together
                ' name one target. For example, in a Product enquiry a LocationToJob line yields
                ' JobId here and ObjectType.Job below. A LocationToLocation line yields 0 with
                ' ObjectType.Product. In a Job enquiry, every line points at its ProductId.
                Select Case EnquiryType
                    Case ObjectType.Job : Return ProductId
                    Case ObjectType.Product : Return If(TransferTypeId = Enumerations.TransferType.LocationToLocation, 0, JobId)
                    Case ObjectType.StructuredProduct : Return If(TransferTypeId = Enumerations.TransferType.LocationToLocation, ProductId, JobId)
                End Select
                ' Any other enquiry type has no linked object and returns 0.
                Return 0
            End Get
        End Property

        Private ReadOnly Property iEnquiryLineItem_ObjectType() As Enumerations.ObjectType Implements IEnquiryDetail.ObjectType
            Get
                ' In a Job enquiry a line always links to a product. In Product or
                ' StructuredProduct enquiries it links to the same kind of object for
                ' location-to-location moves and otherwise to the job.
                Select Case EnquiryType
                    Case ObjectType.Job : Return ObjectType.Product
                    Case ObjectType.Product : Return If(TransferTypeId = Enumerations.TransferType.LocationToLocation, ObjectType.Product, ObjectType.Job)
                    Case ObjectType.StructuredProduct : Return If(TransferTypeId = Enumerations.TransferType.LocationToLocation, ObjectType.StructuredProduct, ObjectType.Job)
                End Select
                ' Pairs with the 0 object id returned for unmapped enquiry types.
                Return ObjectType.None
            End Get
        End Property

        Private ReadOnly Property iEnquiryLineItem_AuditNo() As String Implements IEnquiryDetail.AuditNo
            Get
                Return AuditNo
            End Get
        End Property

        Private ReadOnly Property iEnquiryLineItem_SourceOrderId() As Integer Implements IEnquiryDetail.SourceOrderId
            Get
                ' Stock transfer lines carry no source order, so both source order members return
                ' 0.
                Return 0
            End Get
        End Property

        Private ReadOnly Property iEnquiryLineItem_SourceOrderLineId() As Integer Implements IEnquiryDetail.SourceOrderLineId
            Get
                Return 0
            End Get
        End Property

#End Region


#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Protected, so instances come from GetObject through the data portal rather than direct
        ''' construction.
        ''' </summary>
        Protected Sub New()
        End Sub

        ''' <summary>
        ''' A Factory method to allow this object to be populated from an already executing data reader (ie one that is populating the entire Enquiry Object)
        ''' </summary>
        ''' <param name="edr">A safe data reader with additional helper functions which is already being consumed</param>
        ''' <remarks></remarks>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader, ByVal EnquiryObjectType As ObjectType) As StockTransferLineInfo
            ' FetchChild creates the instance and calls the Child_Fetch overload whose parameters
            ' match these arguments. It does not advance the reader, so the caller's Read loop
            ' controls which row is used.
            Return DataPortal.FetchChild(Of StockTransferLineInfo)(edr, EnquiryObjectType)
        End Function

        ''' <summary>
        ''' A private factory method to allow this object to populate itself from how ever many data rows exist in the derived lists.
        ''' The data reader has already had its first read called by the parent.
        ''' </summary>
        ''' <param name="edr">A safe data reader with additional helper functions which is already being consumed</param>
        ''' <remarks></remarks>
        Private Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader, ByVal EnquiryObjectType As ObjectType)
            ' Populate the Properties based on the same data reader
            With edr

                ' Column names must match the result set of the stored procedure the list runs.
                _Id = .GetInteger("TransferLineId")
                _TransactionId = .GetInteger("TransferId")
                _TransactionNumber = .GetString("TransferNumber")
                _Description = .GetString("Description")
                _TransactionDate = .GetDateTime("TransactionDate")
                _AuditNo = .GetString("AuditNo")
                _HasDocument = .GetBoolean("HasDocument")
                _LineNo = .GetInteger("LineNo")
                _ProductCode = .GetString("ProductCode")
                _ProductDescription = .GetString("ProductDescription")
                _UnitOfMeasureCode = .GetString("UnitOfMeasureCode")
                _UnitOfMeasureDescription = .GetString("UnitOfMeasureDescription")
                _CostCategoryCode = .GetString("CostCategoryCode")
                _CostCategoryDescription = .GetString("CostCategoryDescription")
                _CostCentreCode = .GetString("CostCentreCode")
                _CostCentreDescription = .GetString("CostCentreDescription")
                _StageCode = .GetString("StageCode")
                _StageDescription = .GetString("StageDescription")
                _Quantity = .GetDecimal("Quantity")
                _Cost = .GetDecimal("Cost")
                _Charge = .GetDecimal("Charge")
                _UnitCost = .GetDecimal("UnitCost")
                _TotalCost = .GetDecimal("TotalCost")
                _TotalCharge = .GetDecimal("TotalCharge")
                _FromCode = .GetString("FromCode")
                _FromDescription = .GetString("FromDescription")
                _ToCode = .GetString("ToCode")
                _ToDescription = .GetString("ToDescription")
                _LocationCode = .GetString("LocationCode")
                _LocationDescription = .GetString("LocationDescription")
                _Notes = .GetString("Notes")
                _LastModifiedBy = .GetString("LastModifiedBy")
                _LastModifiedOn = .GetDateTime("LastModifiedOn")
                _CreatedBy = .GetString("CreatedBy")
                _CreatedOn = .GetDateTime("CreatedOn")
                _TransferType = .GetString("TransferType")
                ' Taken from the argument, not the reader, so every line in one list shares the
                ' same EnquiryType.
                _EnquiryType = EnquiryObjectType
                _JobId = .GetInteger("JobId")
                _ProductId = .GetInteger("ProductId")
                ' TransferTypeId is loaded before the Select Case below reads it through the
                ' property.
                _TransferTypeId = .GetInteger("TransferTypeId")

                ' Base Quantity
                Dim factor As Integer = 1
                ' Sign rules. For LocationToLocation the line counts as positive only when
                ' FromLocation is 0; every other case is negative. LocationToJob and
                ' LocationToService are negative, JobToLocation and ServiceToLocation are
                ' positive, and any other value keeps 1.
                Select Case TransferTypeId
                    ' For example, a LocationToLocation line with FromLocation 0, Quantity 5 and a
                    ' unit factor of 1 gives a BaseQuantity of 5. With a non-zero FromLocation it
                    ' gives -5.
                    Case Enumerations.TransferType.LocationToLocation
                        ' FromLocation and ToLocation are read here only for the sign and are not
                        ' kept in fields.
                        If .GetInteger("FromLocation") = 0 Then
                            factor = 1
                        ElseIf .GetInteger("ToLocation") = 0 Then
                            factor = -1
                        Else
                            factor = -1
                        End If

                    ' LocationToJob and LocationToService share the negative sign, covering stock
                    ' that leaves a location.
                    Case Enumerations.TransferType.LocationToJob, Enumerations.TransferType.LocationToService
                        factor = -1
                    ' Transfer types not listed in any Case keep the initial factor of 1.
                    Case Enumerations.TransferType.JobToLocation, Enumerations.TransferType.ServiceToLocation
                        factor = 1
                End Select

                ' The result is factor × Quantity × UnitOfMeasureFactor, rounded to 4 places away
                ' from zero. For example, LocationToJob with Quantity 3 and a factor of 12 gives -36.
                ' Quantity 1.5 with a factor of 0.33333 gives 0.499995, which rounds to 0.5000.
                ' The Quantity property reads _Quantity, so that field must be loaded before this
                ' line.
                _BaseQuantity = Math.Round(factor * Quantity * .GetDecimal("UnitOfMeasureFactor"), 4, MidpointRounding.AwayFromZero)

            End With
        End Sub

#End Region

#End Region

    End Class

End Namespace
