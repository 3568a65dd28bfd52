' Loads the saved purchase transaction lines for one supplier within a date window as a read-only
' list. GetList builds a SupplierTransactionViewCriteria and fetches through the CSLA DataPortal.
' DataPortal_Fetch runs a stored procedure and passes each row, together with its TransactionType,
' to the base class GetObject factory. Child_Fetch fills one line, and it uses the transaction
' type and purchase line type to choose which joined columns become the line's account id, code,
' description and object type. The list is unlocked and its change events are muted while rows are
' added, and both are restored afterwards.
Imports System.Collections.ObjectModel
Imports System.Text
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Common
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Csla

Namespace Creditors.Enquiry

  ''' <summary>
  ''' Read-Only Child Object (TransactionView) containing Purchase transaction line information
  ''' </summary>
  <Serializable()>
  Public Class PurchaseSavedTransactionLineInfo
    Inherits PurchaseTransactionLineInfo(Of PurchaseSavedTransactionLineInfo)

#Region "Constructor"
    ''' <summary>
    ''' Prevents the creation of objects directly using the <see langword="New"/> keyword.
    ''' </summary>
    Private Sub New()
      ' Use Factory Methods to create object.
    End Sub
#End Region


#Region "Properties and Methods"

#Region " Data Access "

    ''' <summary>
    ''' Populates the part of object not covered by base class from the Data Reader.
    ''' </summary>
    ''' <param name="edr">Extended Data Reader positioned on the current row.</param>
    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
      ' Every read inside this block uses the reader positioned on the current row.
      With edr
        LoadProperty(_TransactionNumberProperty, .GetString("TransactionNumber"))
        LoadProperty(_HeaderIdProperty, .GetInteger("HeaderId"))
        LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))
        LoadProperty(_CreatedByProperty, .GetString("CreatedBy"))
        LoadProperty(_LastModifiedOnProperty, .GetDateTime("LastModifiedOn"))
        LoadProperty(_LastModifiedByProperty, .GetString("LastModifiedBy"))
        LoadProperty(_ReferenceProperty, .GetString("Reference"))
        LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
        ' TransactionType has to be loaded before the test below, because that test reads the
        ' TransactionType property rather than the column.
        LoadProperty(_TransactionTypeProperty, .GetEnum(Of TransactionType)("TransactionType"))
        LoadProperty(_IdProperty, .GetInteger("LineId"))
        LoadProperty(_LineNoProperty, .GetInteger("LineNo"))
        ' A cashbook line always takes its account from the general ledger columns and ignores
        ' PurchaseLineTypeId. Every other transaction type chooses its account source from the
        ' purchase line type.
        If TransactionType <> TransactionType.Cashbook Then
          ' When the column is null, AccountType is Nothing, and each comparison below then
          ' evaluates to Nothing, which If treats as False. In that case none of the branches run,
          ' and the account fields and object type are left unloaded. The same happens for any
          ' line type that the branches do not list.
          LoadProperty(_AccountTypeProperty, .GetNullableEnum(Of PurchaseLineType)("PurchaseLineTypeId"))
          ' The line type is read back from the property once so that every branch below tests the
          ' same value.
          Dim lt As PurchaseLineType? = AccountType
          ' Both JC and JS map to the same job columns and the Job object type.
          If lt = PurchaseLineType.JC OrElse lt = PurchaseLineType.JS Then
            LoadProperty(_AccountProperty, .GetInteger("JobId"))
            LoadProperty(_AccountCodeProperty, .GetString("JobCode"))
            LoadProperty(_AccountDescriptionProperty, .GetString("JobDescription"))
            LoadProperty(_ObjectTypeProperty, Enumerations.ObjectType.Job)
          ElseIf lt = PurchaseLineType.GL Then
            LoadProperty(_AccountProperty, .GetInteger("AccountId"))
            LoadProperty(_AccountCodeProperty, .GetString("AccountCode"))
            LoadProperty(_AccountDescriptionProperty, .GetString("AccountDescription"))
            LoadProperty(_ObjectTypeProperty, Enumerations.ObjectType.Account)
          ElseIf lt = PurchaseLineType.SV Then
            LoadProperty(_AccountProperty, .GetInteger("ServiceRequestId"))
            LoadProperty(_AccountCodeProperty, .GetString("ServiceRequestNumber"))
            LoadProperty(_AccountDescriptionProperty, .GetString("ServiceRequestDescription"))
            LoadProperty(_ObjectTypeProperty, Enumerations.ObjectType.ServiceRequest)
          ElseIf lt = PurchaseLineType.IC OrElse lt = PurchaseLineType.SP Then
            LoadProperty(_AccountProperty, .GetInteger("ProductId"))
            LoadProperty(_AccountCodeProperty, .GetString("ProductCode"))
            LoadProperty(_AccountDescriptionProperty, .GetString("ProductDescription"))
            LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
            LoadProperty(_UnitOfMeasureCodeProperty, .GetString("UnitOfMeasureCode"))
            LoadProperty(_UnitOfMeasureDescriptionProperty, .GetString("UnitOfMeasureDescription"))
            LoadProperty(_ObjectTypeProperty, Enumerations.ObjectType.Product)
          ElseIf lt = PurchaseLineType.FA Then
            LoadProperty(_AccountProperty, .GetInteger("FixedAssetId"))
            LoadProperty(_AccountCodeProperty, .GetString("FixedAssetCode"))
            LoadProperty(_AccountDescriptionProperty, .GetString("FixedAssetDescription"))
            LoadProperty(_ObjectTypeProperty, Enumerations.ObjectType.FixedAsset)
          End If
        Else
          ' This is the same mapping as the GL branch, applied to every cashbook line.
          LoadProperty(_AccountProperty, .GetInteger("AccountId"))
          LoadProperty(_AccountCodeProperty, .GetString("AccountCode"))
          LoadProperty(_AccountDescriptionProperty, .GetString("AccountDescription"))
          LoadProperty(_ObjectTypeProperty, Enumerations.ObjectType.Account)
        End If
        ' The fields from here on are loaded for every line, whatever its type.
        LoadProperty(_DescriptionProperty, .GetString("Description"))
        LoadProperty(_AnalysisProperty, .GetInteger("AnalysisCodeId"))
        LoadProperty(_AnalysisCodeProperty, .GetString("AnalysisCodeCode"))
        LoadProperty(_AnalysisDescriptionProperty, .GetString("AnalysisCodeDescription"))
        LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))
        LoadProperty(_ProjectCodeProperty, .GetString("ProjectCode"))
        LoadProperty(_ProjectDescriptionProperty, .GetString("ProjectDescription"))
        ' Quantity, unit costs, cost, total, discount and tax are copied exactly as stored and are
        ' not recalculated here.
        LoadProperty(_QuantityProperty, .GetDecimal("Quantity"))
        LoadProperty(_UnitCostExclusiveProperty, .GetDecimal("UnitCostExclusive"))
        LoadProperty(_CostProperty, .GetDecimal("Cost"))
        LoadProperty(_TotalProperty, .GetDecimal("Total"))
        LoadProperty(_UnitCostInclusiveProperty, .GetDecimal("UnitCostInclusive"))
        LoadProperty(_DiscountPercentageProperty, .GetDecimal("DiscountPercentage"))
        LoadProperty(_DiscountAmountProperty, .GetDecimal("DiscountAmount"))
        LoadProperty(_TaxCodeProperty, .GetInteger("TaxCodeId"))
        LoadProperty(_TaxCodeCodeProperty, .GetString("TaxCodeCode"))
        LoadProperty(_TaxCodeDescriptionProperty, .GetString("TaxCodeDescription"))
        LoadProperty(_TaxProperty, .GetDecimal("Tax"))
        ' A null DeliveryDate column loads as Nothing.
        LoadProperty(_DeliveryDateProperty, .GetNullableDateTime("DeliveryDate"))
        LoadProperty(_NotesProperty, .GetString("Notes"))
        ' The source document and source line identify where this line came from. SourceOrderId
        ' and SourceOrderLineId further down identify the originating order and order line.
        LoadProperty(_SourceDocumentIdProperty, .GetInteger("SourceDocumentId"))
        LoadProperty(_SourceDocumentTypeProperty, .GetString("SourceDocumentType"))
        LoadProperty(_SourceDocumentNumberProperty, .GetString("SourceDocumentNumber"))
        LoadProperty(_SourceLineIdProperty, .GetInteger("SourceLineId"))
        LoadProperty(_LocationCodeProperty, .GetString("LocationCode"))
        LoadProperty(_LocationDescriptionProperty, .GetString("LocationDescription"))
        LoadProperty(_SourceOrderIdProperty, .GetInteger("SourceOrderId"))
        LoadProperty(_SourceOrderLineIdProperty, .GetInteger("SourceOrderLineId"))
      End With
    End Sub

#End Region
#End Region

  End Class

  ''' <summary>
  ''' Read-Only list of <see cref="PurchaseSavedTransactionLineInfo"></see>
  ''' </summary>
  <Serializable()> _
  Public Class PurchaseSavedTransactionLineInfoList
    Inherits CalvefenReadOnlyListBase(Of PurchaseSavedTransactionLineInfoList, PurchaseSavedTransactionLineInfo)

#Region " Constructor "
    Private Sub New()
      ' Use Factory Methods to create object.
    End Sub
#End Region

#Region " Factory Methods "
    ''' <summary>
    ''' The criteria constructor expects the dates first and the supplier id last, which is a
    ''' different order from this method's parameters.
    ''' </summary>
    Friend Shared Function GetList(supplierId As Integer, startDate As Date, endDate As Date) As PurchaseSavedTransactionLineInfoList
      Return DataPortal.Fetch(Of PurchaseSavedTransactionLineInfoList)(New SupplierTransactionViewCriteria(startDate, endDate, supplierId))
    End Function
#End Region

#Region " Data Access "

    ''' <summary>
    ''' Populates the collection of objects from the Data Reader
    ''' </summary>
    ''' <param name="criteria">Lookup criteria for the master object.</param>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As SupplierTransactionViewCriteria)
      ' The list is unlocked so that Add is permitted, and change events are turned off so filling
      ' it does not raise an event for each line.
      IsReadOnly = False
      RaiseListChangedEvents = False

      ' Both the connection manager and the command are wrapped in Using blocks, so they are
      ' disposed even when the reader throws.
      Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd = cm.Connection.CreateCommand
          With cmd

            .CommandType = CommandType.StoredProcedure
            .CommandText = "[cr].[getSupplierSavedTransactionLines]"

            With .Parameters
              .AddWithValue("@SupplierId", criteria.SupplierId)
              .AddWithValue("@StartDate", criteria.StartDate)
              .AddWithValue("@EndDate", criteria.EndDate)
            End With

            Using edr As New ExtendedSafeDataReader(.ExecuteReader)
              While edr.Read
                ' The row's TransactionType is passed to the factory, and Child_Fetch reads the
                ' same column again for its cashbook test.
                Add(PurchaseTransactionLineInfo(Of PurchaseSavedTransactionLineInfo).GetObject(edr, edr.GetEnum(Of TransactionType)("TransactionType")))
              End While
            End Using

          End With
        End Using
      End Using

      ' The list is locked again and notifications resume only after the whole result set has been
      ' read.
      IsReadOnly = True
      RaiseListChangedEvents = True
    End Sub

#End Region

  End Class
End Namespace
