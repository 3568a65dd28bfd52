' Loads one customer group row from [dr].[CustomerGroup] by id, or by code after a scalar query
' resolves the id, and exposes it as a read-only CSLA object. DataPortal_Fetch copies the plain
' columns into managed properties. It keeps the currency id and seven account ids in private
' integer fields. Each related currency or general-ledger account object is fetched only on the
' first read of its property, using the id saved during the fetch, and is then held by the field
' manager so later reads reuse it. IsValid tells callers whether the fetch found a row at all.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla
Imports System.ComponentModel.DataAnnotations

Namespace Debtors
<Serializable()> _
Public NotInheritable Class CustomerGroupDetailInfo
    Inherits CalvefenReadOnlyBase(Of CustomerGroupDetailInfo)

#Region "Business Methods"

#Region "Properties"
    ''' <summary>
    ''' Managed property backing Id; with no setters in the class, its value is set only by
    ''' LoadProperty in DataPortal_Fetch.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
    Public ReadOnly Property Code() As String
        Get
            Return GetProperty(_CodeProperty)
        End Get
    End Property
    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
    Public ReadOnly Property Description() As String
        Get
            Return GetProperty(_DescriptionProperty)
        End Get
    End Property
    ''' <summary>
    ''' Holds the raw CurrencyId column. It is not a managed property, so it is only meaningful
    ''' after DataPortal_Fetch has run, and it feeds the lazy load of Currency.
    ''' </summary>
    Private _CurrencyId As Integer
    Private Shared ReadOnly _CurrencyProperty As PropertyInfo(Of Common.CurrencyDetailInfo) = RegisterProperty(Of Common.CurrencyDetailInfo)(Function(c) c.Currency)
    Public Overloads ReadOnly Property Currency() As Common.CurrencyDetailInfo
        Get
            ' FieldExists is False until the first read loads the value, so the currency is
            ' fetched at most once per instance and later reads return the stored child object. If
            ' no row was found, _CurrencyId is still 0 and the lookup is made with id 0.
            If Not FieldManager.FieldExists(_CurrencyProperty) Then
                ' LoadProperty is used because the property is read-only and has no setter to go
                ' through.
                LoadProperty(_CurrencyProperty, Common.CurrencyDetailInfo.GetObject(_CurrencyId))
            End If
            Return GetProperty(_CurrencyProperty)
        End Get
    End Property
    ''' <summary>
    ''' Filled from the DebtorsAccountId column. Every control-account property below follows the
    ''' same lazy pattern as Currency, each calling AccountDetailInfo.GetObject with its own stored
    ''' id on first read.
    ''' </summary>
    Private _DebtorsControlID As Integer
    Private Shared ReadOnly _DebtorsControlProperty As PropertyInfo(Of GeneralLedger.AccountDetailInfo) = RegisterProperty(Of GeneralLedger.AccountDetailInfo)(Function(c) c.DebtorsControl)
    Public ReadOnly Property DebtorsControl() As GeneralLedger.AccountDetailInfo
        Get
            If Not FieldManager.FieldExists(_DebtorsControlProperty) Then
                LoadProperty(_DebtorsControlProperty, GeneralLedger.AccountDetailInfo.GetObject(_DebtorsControlID))
            End If
            Return GetProperty(_DebtorsControlProperty)
        End Get
    End Property
    ''' <summary>
    ''' Filled from the DepositAccountId column.
    ''' </summary>
    Private _DepositControlID As Integer
    Private Shared ReadOnly _DepositControlProperty As PropertyInfo(Of GeneralLedger.AccountDetailInfo) = RegisterProperty(Of GeneralLedger.AccountDetailInfo)(Function(c) c.DepositControl)
    Public ReadOnly Property DepositControl() As GeneralLedger.AccountDetailInfo
        Get
            If Not FieldManager.FieldExists(_DepositControlProperty) Then
                LoadProperty(_DepositControlProperty, GeneralLedger.AccountDetailInfo.GetObject(_DepositControlID))
            End If
            Return GetProperty(_DepositControlProperty)
        End Get
    End Property
    ''' <summary>
    ''' Filled from the DiscountsAccountId column.
    ''' </summary>
    Private _DiscountsControlId As Integer
    Private Shared ReadOnly _DiscountsControlProperty As PropertyInfo(Of GeneralLedger.AccountDetailInfo) = RegisterProperty(Of GeneralLedger.AccountDetailInfo)(Function(c) c.DiscountsControl)
    Public ReadOnly Property DiscountsControl() As GeneralLedger.AccountDetailInfo
        Get
            If Not FieldManager.FieldExists(_DiscountsControlProperty) Then
                LoadProperty(_DiscountsControlProperty, GeneralLedger.AccountDetailInfo.GetObject(_DiscountsControlId))
            End If
            Return GetProperty(_DiscountsControlProperty)
        End Get
    End Property
    ''' <summary>
    ''' Filled from the RetentionAccountId column.
    ''' </summary>
    Private _RetentionControlId As Integer
    Private Shared ReadOnly _RetentionControlProperty As PropertyInfo(Of GeneralLedger.AccountDetailInfo) = RegisterProperty(Of GeneralLedger.AccountDetailInfo)(Function(c) c.RetentionControl)
    Public ReadOnly Property RetentionControl() As GeneralLedger.AccountDetailInfo
        Get
            If Not FieldManager.FieldExists(_RetentionControlProperty) Then
                LoadProperty(_RetentionControlProperty, GeneralLedger.AccountDetailInfo.GetObject(_RetentionControlId))
            End If
            Return GetProperty(_RetentionControlProperty)
        End Get
    End Property
    ''' <summary>
    ''' Filled from the TaxOnInvoiceAccountId column.
    ''' </summary>
    Private _TaxOnInvoiceControlId As Integer
    Private Shared ReadOnly _TaxOnInvoiceControlProperty As PropertyInfo(Of GeneralLedger.AccountDetailInfo) = RegisterProperty(Of GeneralLedger.AccountDetailInfo)(Function(c) c.TaxOnInvoiceControl)
    Public ReadOnly Property TaxOnInvoiceControl() As GeneralLedger.AccountDetailInfo
        Get
            If Not FieldManager.FieldExists(_TaxOnInvoiceControlProperty) Then
                LoadProperty(_TaxOnInvoiceControlProperty, GeneralLedger.AccountDetailInfo.GetObject(_TaxOnInvoiceControlId))
            End If
            Return GetProperty(_TaxOnInvoiceControlProperty)
        End Get
    End Property
    ''' <summary>
    ''' Filled from the WithholdingAccountId column.
    ''' </summary>
    Private _WithHoldingControlId As Integer
    Private Shared ReadOnly _WithHoldingControlProperty As PropertyInfo(Of GeneralLedger.AccountDetailInfo) = RegisterProperty(Of GeneralLedger.AccountDetailInfo)(Function(c) c.WithHoldingControl)
    Public ReadOnly Property WithHoldingControl() As GeneralLedger.AccountDetailInfo
        Get
            If Not FieldManager.FieldExists(_WithHoldingControlProperty) Then
                LoadProperty(_WithHoldingControlProperty, GeneralLedger.AccountDetailInfo.GetObject(_WithHoldingControlId))
            End If
            Return GetProperty(_WithHoldingControlProperty)
        End Get
    End Property
    ''' <summary>
    ''' Filled from the VoluntaryAccountId column.
    ''' </summary>
    Private _VoluntaryControlId As Integer
    Private Shared ReadOnly _VoluntaryControlProperty As PropertyInfo(Of GeneralLedger.AccountDetailInfo) = RegisterProperty(Of GeneralLedger.AccountDetailInfo)(Function(c) c.VoluntaryControl)
    Public ReadOnly Property VoluntaryControl() As GeneralLedger.AccountDetailInfo
        Get
            If Not FieldManager.FieldExists(_VoluntaryControlProperty) Then
                LoadProperty(_VoluntaryControlProperty, GeneralLedger.AccountDetailInfo.GetObject(_VoluntaryControlId))
            End If
            Return GetProperty(_VoluntaryControlProperty)
        End Get
    End Property
    Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
    Public ReadOnly Property Active() As Boolean
        Get
            Return GetProperty(_ActiveProperty)
        End Get
    End Property

    ''' <summary>
    ''' Starts False and becomes True only when DataPortal_Fetch reads a row. An id with no matching
    ''' row still yields an object with default property values, so callers check this flag rather
    ''' than expecting Nothing.
    ''' </summary>
    Private _isValid As Boolean = False
    Public ReadOnly Property IsValid() As Boolean
        Get
            Return _isValid
        End Get
    End Property

#End Region

#Region "Factory Methods"
    ''' <summary>
    ''' Private, so instances come only from the GetObject factories through the data portal.
    ''' </summary>
    Private Sub New()
    End Sub
    ''' <summary>
    ''' DataPortal.Fetch creates the object and runs the DataPortal_Fetch overload that takes
    ''' SingleCriteria with the integer id.
    ''' </summary>
    Public Shared Function GetObject(ByVal Id As Integer) As CustomerGroupDetailInfo
        Return DataPortal.Fetch(Of CustomerGroupDetailInfo)(New SingleCriteria(Of CustomerGroupDetailInfo, Integer)(Id))
    End Function
    Public Shared Function GetObject(code As String) As CustomerGroupDetailInfo
        ' Reads the id for the given code as a nullable Integer. The table and column names are
        ' fixed strings, and only the code travels as the @Code parameter.
        Dim groupId As Integer? = ScalarCommand.Execute(Of Integer?)(
                String.Format(
                    "SELECT {0} FROM {1}
                                                    WHERE {2} = @Code", "CustomerGroupId", "[dr].[CustomerGroup]", "Code"), "@Code", code)
        ' A null result becomes id 0. For example, an unknown code leads to GetObject(0), which
        ' returns an object whose IsValid is False unless a group row with CustomerGroupId 0
        ' exists.
        Return GetObject(groupId.GetValueOrDefault(0))
    End Function
#End Region

#Region "Data Access"
    ''' <summary>
    ''' Run by the data portal for GetObject(Id). It selects every column of the matching row and
    ''' fills the object from the first row only.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of CustomerGroupDetailInfo, Integer))
        ' The nested Using blocks dispose the reader, command and connection manager in reverse
        ' order, even when a read throws.
        Using cnManager = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using Command = cnManager.Connection.CreateCommand()
                Command.CommandType = CommandType.Text
                Command.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @CustomerGroupId", "[dr].[CustomerGroup]", "CustomerGroupId")
                ' criteria.Value is the id that was passed to GetObject.
                Command.Parameters.AddWithValue("@CustomerGroupId", criteria.Value)
                Using dr = New ExtendedSafeDataReader(Command.ExecuteReader)
                    With dr
                        ' Only one Read is made. When it returns False, every field keeps its
                        ' default and _isValid stays False.
                        If .Read Then
                            _isValid = True
                            ' Foreign keys go into plain fields instead of loading the related
                            ' objects now, so fetching a group does not fetch its currency or
                            ' accounts until they are used.
                            _CurrencyId = .GetInteger("CurrencyId")
                            _DebtorsControlID = .GetInteger("DebtorsAccountId")
                            _DepositControlID = .GetInteger("DepositAccountId")
                            _DiscountsControlId = .GetInteger("DiscountsAccountId")
                            _RetentionControlId = .GetInteger("RetentionAccountId")
                            _TaxOnInvoiceControlId = .GetInteger("TaxOnInvoiceAccountId")
                            _WithHoldingControlId = .GetInteger("WithholdingAccountId")
                            _VoluntaryControlId = .GetInteger("VoluntaryAccountId")
                            ' Plain values are stored with LoadProperty, which sets managed
                            ' properties without a setter.
                            LoadProperty(_IdProperty, .GetInteger("CustomerGroupId"))
                            LoadProperty(_CodeProperty, .GetString("Code"))
                            LoadProperty(_DescriptionProperty, .GetString("Description"))
                            LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                        End If
                    End With
                End Using
            End Using
        End Using
    End Sub

#End Region

#End Region
End Class
End Namespace
