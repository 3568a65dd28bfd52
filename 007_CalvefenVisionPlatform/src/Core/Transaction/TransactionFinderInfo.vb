' Represents one read-only row of a transaction search result, filled from a data reader row by
' the CSLA child data portal. A parent list calls GetObject with a reader positioned on a row, and
' the data portal then runs Child_Fetch to copy the columns into registered properties. Line
' details are not read with the row: they are fetched on the first read of TransactionDetails, and
' only when the row's AllowDrillDown flag is set. Selected is the only property with a setter. The
' shared DeleteObject needs no instance and hands the delete to the module class that matches the
' transaction type.
Imports System.Drawing
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions

Namespace Core.Transaction
<Serializable()>
Public Class TransactionFinderInfo
    Inherits CalvefenGeneralBusinessBase(Of TransactionFinderInfo)

#Region "Business Methods"

    ''' <summary>
    ''' Overrides the base Id and is filled only from the TransactionId column, so it is the key the
    ''' detail lookup and LockId both use.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    Private Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(c) c.TransactionType)
    Public ReadOnly Property TransactionType As TransactionType
        Get
            Return GetProperty(_TransactionTypeProperty)
        End Get
    End Property

    ''' <summary>
    ''' Holds "code (description)" built in Child_Fetch, for example AccountCode "A100" with
    ''' AccountDescription "Main" gives "A100 (Main)"; it holds an empty string when the row has no
    ''' account code.
    ''' </summary>
    Private Shared ReadOnly _AccountProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Account)
    Public ReadOnly Property Account As String
        Get
            Return GetProperty(_AccountProperty)
        End Get
    End Property

    Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(c) c.TransactionDate)
    Public ReadOnly Property TransactionDate As Date?
        Get
            Return GetProperty(_TransactionDateProperty)
        End Get
    End Property

    <Obsolete("Use TransactionNumber property")>
    Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
    ''' <summary>
    ''' Returns the same value as TransactionNumber.
    ''' </summary>
    Public ReadOnly Property Reference As String
        Get
            Return TransactionNumber
        End Get
    End Property

    Private Shared ReadOnly _TransactionNumber As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionNumber)
    Public ReadOnly Property TransactionNumber As String
        Get
            Return GetProperty(_TransactionNumber)
        End Get
    End Property

    Private Shared ReadOnly _TotalProperty As PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.Total)
    Public ReadOnly Property Total As Decimal?
        Get
            Return GetProperty(_TotalProperty)
        End Get
    End Property

    Private Shared ReadOnly _TransactionDetailsProperty As PropertyInfo(Of TransactionFinderDetailInfoList) = RegisterProperty(Of TransactionFinderDetailInfoList)(Function(c) c.TransactionDetails)
    Public ReadOnly Property TransactionDetails As TransactionFinderDetailInfoList
        Get
            ' FieldExists stays false until LoadProperty first runs, so the detail list is fetched
            ' at most once per object, keyed by Id and TransactionType. When AllowDrillDown is
            ' False nothing is loaded, and the getter returns whatever the unloaded field holds.
            If AllowDrillDown AndAlso Not FieldManager.FieldExists(_TransactionDetailsProperty) Then
                LoadProperty(_TransactionDetailsProperty, TransactionFinderDetailInfoList.GetList(Id, TransactionType))
            End If
            Return GetProperty(_TransactionDetailsProperty)
        End Get
    End Property

    Private Shared ReadOnly _SelectedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Selected)
    ''' <summary>
    ''' Unlike the loaders in Child_Fetch, this goes through SetProperty, so it is the one value a
    ''' caller can change after the fetch.
    ''' </summary>
    Public Property Selected As Boolean
        Get
            Return GetProperty(_SelectedProperty)
        End Get
        Set(value As Boolean)
            SetProperty(_SelectedProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _AllowDrillDownProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowDrillDown)
    ''' <summary>
    ''' Set only from the AllowDrillDown column and checked by TransactionDetails before it fetches
    ''' detail lines.
    ''' </summary>
    Public Readonly Property AllowDrillDown As Boolean
        Get
            Return GetProperty(_AllowDrillDownProperty)
        End Get
    End Property

    Private Shared ReadOnly _AllowMigrateProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowMigrate)
    ''' <summary>
    ''' Set only from the AllowMigrate column; nothing in this class reads it.
    ''' </summary>
    Public ReadOnly Property AllowMigrate As Boolean
        Get
            Return GetProperty(_AllowMigrateProperty)
        End Get
    End Property

    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
    Public ReadOnly Property Description As String
        Get
            Return GetProperty(_DescriptionProperty)
        End Get
    End Property

    Public ReadOnly Property LockDescription As String
        Get
            ' Formats the enum with "g" to get its member name, for example "SalesInvoice", passes
            ' that through ToFriendlyName, then adds a space and the transaction number.
            Return $"{TransactionType.ToString("g").ToFriendlyName} {Reference}"
        End Get
    End Property

    Public ReadOnly Property LockId As Integer
        Get
            ' Matches Id, so LockId and LockDescription together identify the same transaction the
            ' row was fetched for.
            Return Id
        End Get
    End Property

#End Region

#Region "Factory Methods"

    ''' <summary>
    ''' Being private, this constructor lets instances come only through the data portal in
    ''' GetObject, never by direct creation.
    ''' </summary>
    Private Sub New()
        ' Prevent direct creation
    End Sub

    ''' <summary>
    ''' The reader must already point at the row to load. FetchChild creates the object and passes
    ''' dr on to Child_Fetch, so the column names read there must exist in the caller's query.
    ''' </summary>
    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As TransactionFinderInfo
        Return DataPortal.FetchChild(Of TransactionFinderInfo)(dr)
    End Function


    ''' <summary>
    ''' The finder row is never loaded here. The call goes straight to the matching class's own
    ''' shared DeleteObject with the given id, so any rules around the delete belong to that class.
    ''' </summary>
    Public Shared Sub DeleteObject(ByVal TransactionType As TransactionType, ByVal TransactionId As Integer)
        Select Case TransactionType
            Case TransactionType.Cashbook
                Cashbook.Transaction.Cashbook.DeleteObject(TransactionId)
            Case TransactionType.CustomerJournal
                Debtors.Transaction.CustomerJournal.DeleteObject(TransactionId)
            Case TransactionType.SupplierJournal
                Creditors.Transaction.SupplierJournal.DeleteObject(TransactionId)
            Case TransactionType.Journal
                GeneralLedger.Transaction.Journal.DeleteObject(TransactionId)
            Case TransactionType.PurchaseCredit
                Creditors.Transaction.PurchaseCredit.DeleteObject(TransactionId)
            Case TransactionType.PurchaseDelivery
                Creditors.Transaction.PurchaseDelivery.DeleteObject(TransactionId)
            Case TransactionType.PurchaseInvoice
                Creditors.Transaction.PurchaseInvoice.DeleteObject(TransactionId)
            Case TransactionType.PurchaseOrder
                Creditors.Transaction.PurchaseOrder.DeleteObject(TransactionId)
            Case TransactionType.PurchaseRequisition
                Creditors.Transaction.PurchaseRequisition.DeleteObject(TransactionId)
            Case TransactionType.PurchaseReturn
                Creditors.Transaction.PurchaseReturn.DeleteObject(TransactionId)
            Case TransactionType.SalesCredit
                Debtors.Transaction.SalesCredit.DeleteObject(TransactionId)
            Case TransactionType.SalesDelivery
                Debtors.Transaction.SalesDelivery.DeleteObject(TransactionId)
            Case TransactionType.SalesInvoice
                Debtors.Transaction.SalesInvoice.DeleteObject(TransactionId)
            Case TransactionType.SalesOrder
                Debtors.Transaction.SalesOrder.DeleteObject(TransactionId)
            Case TransactionType.SalesQuote
                Debtors.Transaction.SalesQuote.DeleteObject(TransactionId)
            Case TransactionType.SalesPick
                Debtors.Transaction.SalesPick.DeleteObject(TransactionId)
            Case TransactionType.SalesReturn
                Debtors.Transaction.SalesReturn.DeleteObject(TransactionId)
            Case TransactionType.StockTransfer
                Inventory.Transaction.StockTransfer.DeleteObject(TransactionId)
            Case TransactionType.ManufactureOrder
                Inventory.Transaction.ManufactureOrder.DeleteObject(TransactionId)
            Case TransactionType.ManufactureIssue
                Inventory.Transaction.ManufactureIssue.DeleteObject(TransactionId)
            Case TransactionType.ManufactureReturn
                Inventory.Transaction.ManufactureReturn.DeleteObject(TransactionId)
            Case TransactionType.Timesheet
                JobCosting.Transaction.Timesheet.DeleteObject(TransactionId)
            Case TransactionType.JobEstimate
                JobCosting.Transaction.JobEstimate.DeleteObject(TransactionId)
            Case TransactionType.JobCost
                JobCosting.Transaction.JobCost.DeleteObject(TransactionId)
            Case TransactionType.JobPreInvoice
                JobCosting.Transaction.JobPreInvoice.DeleteObject(TransactionId)
            Case TransactionType.JobCostedInvoice
                JobCosting.Transaction.JobCostedInvoice.DeleteObject(TransactionId)
            Case TransactionType.JobCredit
                JobCosting.Transaction.JobCredit.DeleteObject(TransactionId)
            Case TransactionType.JobJournal
                JobCosting.Transaction.JobJournal.DeleteObject(TransactionId)
            Case TransactionType.FixedAssetJournal
                FixedAssets.Transaction.FixedAssetJournal.DeleteObject(TransactionId)
            Case TransactionType.DepreciationRun
                FixedAssets.Transaction.DepreciationRun.DeleteObject(TransactionId)
            Case TransactionType.ServiceAction
                Service.Transaction.ServiceAction.DeleteObject(TransactionId)
            Case TransactionType.MeterReading
                Service.Transaction.MeterReading.DeleteObject(TransactionId)
            Case TransactionType.MeterBilling
                Service.Transaction.MeterBilling.DeleteObject(TransactionId)
            Case TransactionType.MeterServicing
                Service.Transaction.MeterServicing.DeleteObject(TransactionId)
            Case TransactionType.ServiceQuote
                Service.Transaction.ServiceQuote.DeleteObject(TransactionId)
            Case TransactionType.ServiceJournal
                Service.Transaction.ServiceJournal.DeleteObject(TransactionId)
            Case Else
                ' Any type with no branch above, for example one added to the enum later, ends
                ' here with the enum member's name in the message. A new transaction type needs
                ' its own Case line before its rows can be deleted through this method.
                Throw New NotImplementedException(String.Format("DeleteObject in TransactionFinderInfo has no entry for {0}", [Enum].GetName(GetType(TransactionType), TransactionType)))
        End Select
    End Sub

    ''' <summary>
    ''' Runs through DataPortal.FetchChild from GetObject. It reads one row by column name and uses
    ''' LoadProperty, so values are stored directly rather than through SetProperty.
    ''' </summary>
    Private Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)
        With dr
            LoadProperty(_IdProperty, .GetInteger("TransactionId"))
            ' Only AccountCode is tested for DBNull. When it has a value, AccountDescription is
            ' read too and wrapped in brackets after the code.
            LoadProperty(_AccountProperty, If(.IsDBNull("AccountCode"), "", $"{ .GetString("AccountCode")} ({ .GetString("AccountDescription")})"))
            LoadProperty(_TransactionTypeProperty, .GetEnum(Of TransactionType)("TransactionType"))
            LoadProperty(_TransactionNumber, .GetString("TransactionNumber"))
            ' GetValue returns the raw column value, which is loaded into the nullable Date and
            ' Decimal properties for TransactionDate and Total.
            LoadProperty(_TransactionDateProperty, .GetValue("TransactionDate"))
            LoadProperty(_TotalProperty, .GetValue("TransactionTotal"))
            LoadProperty(_DescriptionProperty, .GetString("Description"))
            ' These two flags come from the query rather than from this class: AllowDrillDown
            ' decides whether TransactionDetails will ever fetch detail lines.
            LoadProperty(_AllowDrillDownProperty, .GetBoolean("AllowDrillDown"))
            LoadProperty(_AllowMigrateProperty, .GetBoolean("AllowMigrate"))
        End With
    End Sub

#End Region



End Class
End Namespace
