' Read-only enquiry objects for fixed-asset transactions: a generic base for one transaction line,
' and an insurance record with its list. Each line object is filled from the current row of a data
' reader, plus a transaction type that the caller passes in rather than reading it from the row.
' The line exposes its values through its own properties and through IEnquiryDetail and
' ITransactionLineViewerInfo. IEnquiryDetail's object type is derived from the transaction type,
' and its object id comes from the party. InsuranceInfoList runs a stored procedure for one fixed
' asset and builds one InsuranceInfo per returned row through the CSLA data portal's child fetch.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Commands
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions

Namespace FixedAssets.Enquiry

    ''' <summary>
    ''' Self-referencing generic base so that each RegisterProperty lambda is typed to the concrete
    ''' subclass T and GetObject returns T directly. It is MustInherit with a protected constructor,
    ''' so only a concrete subclass can be fetched. All values are set once in Child_Fetch through
    ''' LoadProperty, and every public property is read-only.
    ''' </summary>
    <Serializable()>
    Public MustInherit Class FixedAssetTransactionLineInfo(Of T As FixedAssetTransactionLineInfo(Of T))
        Inherits CalvefenReadOnlyBase(Of T)
        Implements IEnquiryDetail, ITransactionLineViewerInfo

#Region " Properties "

        ''' <summary>
        ''' Backing field for Id, loaded from the "LineId" column. Id overrides the base Id and also
        ''' serves as ITransactionLineViewerInfo.TransactionLineId, so both return the same line
        ''' key.
        ''' </summary>
        Protected Shared ReadOnly _IdProperty As Csla.PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.Id)
        Public Overrides ReadOnly Property Id() As Integer Implements ITransactionLineViewerInfo.TransactionLineId
            Get
                Return MyBase.GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Loaded from the transactionType argument of Child_Fetch, not from the reader. Every line
        ''' built by one GetObject call therefore carries whatever type its caller passed, whatever
        ''' the row holds.
        ''' </summary>
        Protected Shared ReadOnly _TransactionTypeProperty As Csla.PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(p) p.TransactionType)
        Public ReadOnly Property TransactionType() As TransactionType Implements ITransactionLineViewerInfo.TransactionType
            Get
                Return MyBase.GetProperty(_TransactionTypeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Registered, but the getter below does not read this field and Child_Fetch never loads
        ''' it. The name is computed on every call from TransactionType.
        ''' </summary>
        Protected Shared ReadOnly _TransactionTypeNameProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.TransactionTypeName)
        Public ReadOnly Property TransactionTypeName() As String Implements ITransactionLineViewerInfo.TransactionTypeName
            Get
                ' Derived from the enum member name through ToFriendlyName, so renaming a
                ' TransactionType member changes the text shown.
                Return Me.TransactionType.ToString.ToFriendlyName
            End Get
        End Property

        Protected Shared ReadOnly _TransactionIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.TransactionId)
        Public ReadOnly Property TransactionId() As Integer Implements ITransactionLineViewerInfo.TransactionId
            Get
                Return MyBase.GetProperty(_TransactionIdProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.TransactionNumber)
        Public ReadOnly Property TransactionNumber() As String
            Get
                Return MyBase.GetProperty(_TransactionNumberProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(p) p.TransactionDate)
        Public ReadOnly Property TransactionDate() As DateTime
            Get
                Return MyBase.GetProperty(_TransactionDateProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ReferenceProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Reference)
        Public ReadOnly Property Reference As String
            Get
                Return MyBase.GetProperty(_ReferenceProperty)
            End Get
        End Property

        Protected Shared ReadOnly _LineNumberProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.LineNumber)
        Public ReadOnly Property LineNumber() As Integer
            Get
                Return MyBase.GetProperty(_LineNumberProperty)
            End Get
        End Property

        Protected Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Notes)
        Public ReadOnly Property Notes() As String
            Get
                Return MyBase.GetProperty(_NotesProperty)
            End Get
        End Property

        Protected Shared ReadOnly _DescriptionProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Description)
        Public ReadOnly Property Description As String
            Get
                Return MyBase.GetProperty(_DescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Nullable because it is loaded with GetNullableDateTime from the "DueDate" column, so a
        ''' line without a due date keeps Nothing instead of a default date.
        ''' </summary>
        Protected Shared ReadOnly _DeliveryDateProperty As Csla.PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(p) p.DeliveryDate)
        Public ReadOnly Property DeliveryDate As Date?
            Get
                Return MyBase.GetProperty(_DeliveryDateProperty)
            End Get
        End Property

        Protected Shared ReadOnly _CompletedProperty As Csla.PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(p) p.Completed)
        Public ReadOnly Property Completed As Boolean
            Get
                Return MyBase.GetProperty(_CompletedProperty)
            End Get
        End Property

        Protected Shared ReadOnly _QuantityProperty As Csla.PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.Quantity)
        Public ReadOnly Property Quantity As Decimal
            Get
                Return MyBase.GetProperty(_QuantityProperty)
            End Get
        End Property

        Protected Shared ReadOnly _UnitCostExclusiveProperty As Csla.PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.UnitCostExclusive)
        Public ReadOnly Property UnitCostExclusive As Decimal
            Get
                Return MyBase.GetProperty(_UnitCostExclusiveProperty)
            End Get
        End Property

        Protected Shared ReadOnly _UnitCostInclusiveProperty As Csla.PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.UnitCostInclusive)
        Public ReadOnly Property UnitCostInclusive As Decimal
            Get
                Return MyBase.GetProperty(_UnitCostInclusiveProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ExtendedPriceProperty As Csla.PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.ExtendedPrice)
        Public ReadOnly Property ExtendedPrice As Decimal
            Get
                Return MyBase.GetProperty(_ExtendedPriceProperty)
            End Get
        End Property

        Protected Shared ReadOnly _DiscountPercentageProperty As Csla.PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.DiscountPercentage)
        Public ReadOnly Property DiscountPercentage() As Decimal
            Get
                Return MyBase.GetProperty(_DiscountPercentageProperty)
            End Get
        End Property

        Protected Shared ReadOnly _DiscountAmountProperty As Csla.PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.DiscountAmount)
        Public ReadOnly Property DiscountAmount As Decimal
            Get
                Return MyBase.GetProperty(_DiscountAmountProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TaxProperty As Csla.PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.Tax)
        Public ReadOnly Property Tax As Decimal
            Get
                Return MyBase.GetProperty(_TaxProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TotalProperty As Csla.PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.Total)
        Public ReadOnly Property Total As Decimal
            Get
                Return MyBase.GetProperty(_TotalProperty)
            End Get
        End Property

        ''' <summary>
        ''' The integer key of the analysis code; the matching code text and description are held in
        ''' separate properties, each loaded from its own column.
        ''' </summary>
        Protected Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.AnalysisCode)
        Public ReadOnly Property AnalysisCode() As Integer
            Get
                Return MyBase.GetProperty(_AnalysisCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _AnalysisCodeCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.AnalysisCodeCode)
        Public ReadOnly Property AnalysisCodeCode() As String
            Get
                Return MyBase.GetProperty(_AnalysisCodeCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _AnalysisCodeDescriptionProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.AnalysisCodeDescription)
        Public ReadOnly Property AnalysisCodeDescription As String
            Get
                Return MyBase.GetProperty(_AnalysisCodeDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Project follows the same pattern as AnalysisCode and TaxCode: an integer key plus code
        ''' and description strings, all taken from the same row.
        ''' </summary>
        Protected Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.Project)
        Public ReadOnly Property Project() As Integer
            Get
                Return MyBase.GetProperty(_ProjectProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ProjectCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.ProjectCode)
        Public ReadOnly Property ProjectCode() As String
            Get
                Return MyBase.GetProperty(_ProjectCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ProjectDescriptionProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.ProjectDescription)
        Public ReadOnly Property ProjectDescription() As String
            Get
                Return MyBase.GetProperty(_ProjectDescriptionProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TaxCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.TaxCode)
        Public ReadOnly Property TaxCode() As Integer
            Get
                Return MyBase.GetProperty(_TaxCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TaxCodeCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.TaxCodeCode)
        Public ReadOnly Property TaxCodeCode() As String
            Get
                Return MyBase.GetProperty(_TaxCodeCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TaxCodeDescriptionProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.TaxCodeDescription)
        Public ReadOnly Property TaxCodeDescription As String
            Get
                Return MyBase.GetProperty(_TaxCodeDescriptionProperty)
            End Get
        End Property

#Region " Supplier "

        ''' <summary>
        ''' Loaded from the "PartyID" column. IEnquiryDetail.ObjectId also returns this value, so
        ''' for purchase invoices and credits it identifies the supplier.
        ''' </summary>
        Protected Shared ReadOnly _PartyProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.Party)
        Public ReadOnly Property Party() As Integer
            Get
                Return MyBase.GetProperty(_PartyProperty)
            End Get
        End Property

        ''' <summary>
        ''' Registered by name through a new PropertyInfo rather than a lambda, because no public
        ''' property wraps it. It is loaded in Child_Fetch and can only be read through the field,
        ''' for example with ReadProperty.
        ''' </summary>
        Protected Shared ReadOnly _PartyTypeNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("PartyTypeName"))

        Protected Shared ReadOnly _PartyCodeProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.PartyCode)
        Public ReadOnly Property PartyCode() As String
            Get
                Return MyBase.GetProperty(_PartyCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _PartyDescriptionProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.PartyDescription)
        Public ReadOnly Property PartyDescription As String
            Get
                Return MyBase.GetProperty(_PartyDescriptionProperty)
            End Get
        End Property

#End Region

        ''' <summary>
        ''' The four audit properties below are plain strings and dates taken from the row as
        ''' stored; no conversion is applied.
        ''' </summary>
        Protected Shared ReadOnly _CreatedByProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.CreatedBy)
        Public ReadOnly Property CreatedBy As String
            Get
                Return MyBase.GetProperty(_CreatedByProperty)
            End Get
        End Property

        Protected Shared ReadOnly _CreatedOnProperty As Csla.PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(p) p.CreatedOn)
        Public ReadOnly Property CreatedOn As Date
            Get
                Return MyBase.GetProperty(_CreatedOnProperty)
            End Get
        End Property

        Protected Shared ReadOnly _LastModifiedByProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.LastModifiedBy)
        Public ReadOnly Property LastModifiedBy As String
            Get
                Return MyBase.GetProperty(_LastModifiedByProperty)
            End Get
        End Property

        Protected Shared ReadOnly _LastModifiedOnProperty As Csla.PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(p) p.LastModifiedOn)
        Public ReadOnly Property LastModifiedOn As Date
            Get
                Return MyBase.GetProperty(_LastModifiedOnProperty)
            End Get
        End Property

        Protected Shared ReadOnly _HasDocumentProperty As Csla.PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(p) p.HasDocument)
        Public ReadOnly Property HasDocument As Boolean
            Get
                Return MyBase.GetProperty(_HasDocumentProperty)
            End Get
        End Property

        ''' <summary>
        ''' The source order id and line id are also returned through IEnquiryDetail.SourceOrderId
        ''' and SourceOrderLineId, so enquiry consumers can link a line back to its order.
        ''' </summary>
        Protected Shared ReadOnly _SourceOrderIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.SourceOrderId)
        Public ReadOnly Property SourceOrderId As Integer
            Get
                Return MyBase.GetProperty(_SourceOrderIdProperty)
            End Get
        End Property

        Protected Shared ReadOnly _SourceOrderLineIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.SourceOrderLineId)
        Public ReadOnly Property SourceOrderLineId As Integer
            Get
                Return MyBase.GetProperty(_SourceOrderLineIdProperty)
            End Get
        End Property

        Protected Shared ReadOnly _SourceOrderNumberProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.SourceOrderNumber)
        Public ReadOnly Property SourceOrderNumber As String
            Get
                Return MyBase.GetProperty(_SourceOrderNumberProperty)
            End Get
        End Property

        Protected Shared ReadOnly _SourceOrderReferenceProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.SourceOrderReference)
        Public ReadOnly Property SourceOrderReference As String
            Get
                Return MyBase.GetProperty(_SourceOrderReferenceProperty)
            End Get
        End Property

        ''' <summary>
        ''' Like _PartyTypeNameProperty, this is registered by name with no public wrapper. It is
        ''' loaded from the "ObjectId" column, but IEnquiryDetail.ObjectId returns Party and not
        ''' this value.
        ''' </summary>
        Protected Shared ReadOnly _ObjectIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("ObjectId"))


#End Region

        ''' <summary>
        ''' Protected so that only subclasses, created by the CSLA data portal during FetchChild,
        ''' can construct instances.
        ''' </summary>
        Protected Sub New()
        End Sub

#Region " IEnquiryDetail "

        Private ReadOnly Property IEnquiryDetail_LineNumber() As Integer Implements IEnquiryDetail.LineNumber
            Get
                Return LineNumber
            End Get
        End Property

        ''' <summary>
        ''' Widens the non-nullable TransactionType to the interface's nullable type. For this class
        ''' the value is therefore never Nothing.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_TransactionType() As System.Nullable(Of TransactionType) Implements IEnquiryDetail.TransactionType
            Get
                Return TransactionType
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetail_TransactionId() As Integer Implements IEnquiryDetail.TransactionId
            Get
                Return TransactionId
            End Get
        End Property

        ''' <summary>
        ''' Lines of this kind have no alternate transaction, so the type is Nothing and the id
        ''' below is 0 rather than a real key.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_AlternateTransactionType() As TransactionType? Implements IEnquiryDetail.AlternateTransactionType
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetail_AlternateTransactionId() As Integer Implements IEnquiryDetail.AlternateTransactionId
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Maps the transaction type to the kind of object that ObjectId refers to. For example, a
        ''' line with TransactionType.PurchaseCredit gives ObjectType.Supplier, paired with Party as
        ''' its id; any other type, including a sales type, gives ObjectType.None.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_ObjectType() As ObjectType Implements IEnquiryDetail.ObjectType
            Get
                Select Case Me.TransactionType
                    Case Core.Enumerations.TransactionType.PurchaseInvoice, Core.Enumerations.TransactionType.PurchaseCredit : Return ObjectType.Supplier
                    Case Else : Return ObjectType.None
                End Select
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetail_ObjectId() As Integer Implements IEnquiryDetail.ObjectId
            Get
                Return Party
            End Get
        End Property

        ''' <summary>
        ''' No audit number is kept for these lines, so enquiry consumers always receive an empty
        ''' string here.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_AuditNo As String Implements IEnquiryDetail.AuditNo
            Get
                Return String.Empty
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetail_SourceOrderId As Integer Implements IEnquiryDetail.SourceOrderId
            Get
                Return SourceOrderId
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetail_SourceOrderLineId As Integer Implements IEnquiryDetail.SourceOrderLineId
            Get
                Return SourceOrderLineId
            End Get
        End Property

#End Region

        ''' <summary>
        ''' Called by list loaders with a reader already positioned on a row by Read. FetchChild
        ''' matches the (reader, type) arguments to the Child_Fetch overload below, which reads only
        ''' the current row and does not advance the reader.
        ''' </summary>
        Friend Shared Function GetObject(dr As ExtendedSafeDataReader, transactionType As TransactionType) As T
            Return DataPortal.FetchChild(Of T)(dr, transactionType)
        End Function

        ''' <summary>
        ''' Copies one row into the object with LoadProperty, which sets values without the
        ''' authorization and rule checks that a setter would run. Every column named here must
        ''' exist in the result set of the calling query. Some columns map to differently named
        ''' properties: LineId to Id, DueDate to DeliveryDate, and PartyID to Party.
        ''' </summary>
        Private Sub Child_Fetch(dr As ExtendedSafeDataReader, transactionType As TransactionType)

            LoadProperty(_IdProperty, dr.GetInteger("LineId"))
            LoadProperty(_TransactionTypeProperty, transactionType)
            LoadProperty(_TransactionIdProperty, dr.GetInteger("TransactionId"))
            LoadProperty(_TransactionNumberProperty, dr.GetString("TransactionNumber"))
            LoadProperty(_TransactionDateProperty, dr.GetDateTime("TransactionDate"))
            LoadProperty(_ReferenceProperty, dr.GetString("Reference"))
            LoadProperty(_LineNumberProperty, dr.GetInteger("LineNumber"))
            LoadProperty(_NotesProperty, dr.GetString("Notes"))
            LoadProperty(_DescriptionProperty, dr.GetString("Description"))
            LoadProperty(_DeliveryDateProperty, dr.GetNullableDateTime("DueDate"))
            LoadProperty(_CompletedProperty, dr.GetBoolean("Completed"))
            LoadProperty(_QuantityProperty, dr.GetDecimal("Quantity"))
            LoadProperty(_UnitCostExclusiveProperty, dr.GetDecimal("UnitCostExclusive"))
            LoadProperty(_UnitCostInclusiveProperty, dr.GetDecimal("UnitCostInclusive"))
            LoadProperty(_ExtendedPriceProperty, dr.GetDecimal("ExtendedPrice"))
            LoadProperty(_DiscountPercentageProperty, dr.GetDecimal("DiscountPercentage"))
            LoadProperty(_DiscountAmountProperty, dr.GetDecimal("DiscountAmount"))
            LoadProperty(_TaxProperty, dr.GetDecimal("Tax"))
            LoadProperty(_TotalProperty, dr.GetDecimal("Total"))
            LoadProperty(_AnalysisCodeProperty, dr.GetInteger("AnalysisCode"))
            LoadProperty(_AnalysisCodeCodeProperty, dr.GetString("AnalysisCodeCode"))
            LoadProperty(_AnalysisCodeDescriptionProperty, dr.GetString("AnalysisCodeDescription"))
            LoadProperty(_ProjectProperty, dr.GetInteger("Project"))
            LoadProperty(_ProjectCodeProperty, dr.GetString("ProjectCode"))
            LoadProperty(_ProjectDescriptionProperty, dr.GetString("ProjectDescription"))
            LoadProperty(_TaxCodeProperty, dr.GetInteger("TaxCode"))
            LoadProperty(_TaxCodeCodeProperty, dr.GetString("TaxCodeCode"))
            LoadProperty(_TaxCodeDescriptionProperty, dr.GetString("TaxCodeDescription"))

            ' The party values come from generic Party columns. IEnquiryDetail_ObjectType reports
            ' them as a supplier only for purchase invoice and purchase credit lines.
            LoadProperty(_PartyTypeNameProperty, dr.GetString("PartyTypeName"))
            LoadProperty(_PartyProperty, dr.GetInteger("PartyID"))
            LoadProperty(_PartyCodeProperty, dr.GetString("PartyCode"))
            LoadProperty(_PartyDescriptionProperty, dr.GetString("PartyDescription"))

            LoadProperty(_CreatedByProperty, dr.GetString("CreatedBy"))
            LoadProperty(_CreatedOnProperty, dr.GetDateTime("CreatedOn"))
            LoadProperty(_LastModifiedByProperty, dr.GetString("LastModifiedBy"))
            LoadProperty(_LastModifiedOnProperty, dr.GetDateTime("LastModifiedOn"))
            LoadProperty(_HasDocumentProperty, dr.GetBoolean("HasDocument"))
            LoadProperty(_SourceOrderIdProperty, dr.GetInteger("SourceOrderId"))
            LoadProperty(_SourceOrderLineIdProperty, dr.GetInteger("SourceOrderLineId"))
            LoadProperty(_SourceOrderNumberProperty, dr.GetString("SourceOrderNumber"))
            LoadProperty(_SourceOrderReferenceProperty, dr.GetString("SourceOrderReference"))
            LoadProperty(_ObjectIdProperty, dr.GetInteger("ObjectId"))

        End Sub

    End Class

    ''' <summary>
    ''' One insurance entry for a fixed asset, built from a single row of the insurance enquiry
    ''' procedure. It is created only through GetObject, because the constructor below is private.
    ''' </summary>
    <Serializable()>
    Public Class InsuranceInfo

        Inherits CalvefenReadOnlyBase(Of InsuranceInfo)

#Region " Properties "

        Private Shared ReadOnly _IdProperty As Csla.PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _InsuranceDetailsProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.InsuranceDetails)
        Public ReadOnly Property InsuranceDetails As String
            Get
                Return GetProperty(_InsuranceDetailsProperty)
            End Get
        End Property

        Private Shared ReadOnly _InsuredAmountProperty As Csla.PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.InsuredAmount)
        Public ReadOnly Property InsuredAmount As Decimal
            Get
                Return GetProperty(_InsuredAmountProperty)
            End Get
        End Property

#End Region

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Called by InsuranceInfoList.Child_Fetch for each row. FetchChild routes the reader to
        ''' the private Child_Fetch overload that takes one ExtendedSafeDataReader.
        ''' </summary>
        Friend Shared Function GetObject(dr As ExtendedSafeDataReader) As InsuranceInfo
            Return DataPortal.FetchChild(Of InsuranceInfo)(dr)
        End Function

        ''' <summary>
        ''' Create the Insurance info object from the datareader returned from the data source
        ''' </summary>
        ''' <param name="dr"><see cref="DataReader" /> containing the result of the data query.</param>
        Private Sub Child_Fetch(dr As ExtendedSafeDataReader)
            With dr
                LoadProperty(_IdProperty, .GetInteger("InsuranceId"))
                ' Combines the row's "Code" and "Description" columns into one display string
                ' through CommonCommands.FormatCodeAndDescription. The separate code and
                ' description values are not kept.
                LoadProperty(_InsuranceDetailsProperty, CommonCommands.FormatCodeAndDescription(.GetString("Code"), .GetString("Description")))
                LoadProperty(_InsuredAmountProperty, .GetDecimal("InsuredAmount"))
            End With
        End Sub

    End Class

    ''' <summary>
    ''' Read-only list of InsuranceInfo for one fixed asset. It is filled only by Child_Fetch, so
    ''' callers cannot add or remove items.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class InsuranceInfoList
        Inherits CalvefenReadOnlyListBase(Of InsuranceInfoList, InsuranceInfo)

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Friend entry point. FetchChild passes fixedAssetId to the Child_Fetch overload below,
        ''' which queries the database directly instead of taking a reader from a parent object.
        ''' </summary>
        Friend Shared Function GetList(fixedAssetId As Integer) As InsuranceInfoList
            Return DataPortal.FetchChild(Of InsuranceInfoList)(fixedAssetId)
        End Function

        Private Overloads Sub Child_Fetch(fixedAssetId As Integer)

            ' The list is unlocked so that Add is allowed, and list-change notifications are muted
            ' so that binding does not react to each row. Both settings are reversed once all rows
            ' have been added.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            ' Opens a connection of the Platform type through ConnectionManager. The Using blocks
            ' dispose the command, the reader and the manager in reverse order once the rows have
            ' been read.
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    ' The stored procedure receives the asset key as @FixedAssetId. If it returns
                    ' no rows, the loop never runs and the list stays empty.
                    cmd.CommandText = "[fa].[getInsuranceInfoEnquiry]"
                    cmd.Parameters.AddWithValue("@FixedAssetId", fixedAssetId)


                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        ' Each Read moves to the next row before InsuranceInfo.GetObject copies
                        ' it, so the list keeps the same order as the procedure's result set.
                        While dr.Read
                            Me.Add(InsuranceInfo.GetObject(dr))
                        End While
                    End Using
                End Using
            End Using

            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub

    End Class


End Namespace
