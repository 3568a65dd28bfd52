' Loads one supplier group row from [cr].[SupplierGroup], either by numeric id or by code, and
' exposes it as a read-only object. A lookup by code runs a scalar query for the id and then uses
' the same id fetch. DataPortal_Fetch copies the scalar columns into managed properties. It keeps
' the currency id and five account ids as plain integers. The Currency and account properties turn
' those ids into CurrencyDetailInfo and AccountDetailInfo objects only when they are first read,
' so the lookups cost nothing unless used. IsValid tells callers whether the fetch found a row.
Imports System.Data.Sql
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Csla
Namespace Creditors
<Serializable()> _
Public NotInheritable Class SupplierGroupDetailInfo
    Inherits CalvefenReadOnlyBase(Of SupplierGroupDetailInfo)


#Region " Business Methods "

    ''' <summary>
    ''' Defines the <see cref="Id"/> property.
    ''' </summary>
    ''' <remarks></remarks> 
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    ''' <summary>
    ''' Defines the <see cref="Code"/> property. 
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
    Public ReadOnly Property Code() As String
        Get
            Return GetProperty(_CodeProperty)
        End Get
    End Property

    ''' <summary>
    ''' Defines the <see cref="Description"/> property.
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
    Public ReadOnly Property Description() As String
        Get
            Return GetProperty(_DescriptionProperty)
        End Get
    End Property

    ''' <summary>
    ''' Defines the <see cref="Currency"/> property.
    ''' </summary>
    ''' <remarks></remarks>
    Private _CurrencyId As Integer
    Private Shared ReadOnly _CurrencyProperty As PropertyInfo(Of CurrencyDetailInfo) = RegisterProperty(Of CurrencyDetailInfo)(Function(c) c.Currency)
    ''' <summary>
    ''' On first read the currency object is built from _CurrencyId, which the fetch sets, and
    ''' stored in the field manager. FieldExists is then true, so later reads return the stored
    ''' value without calling CurrencyDetailInfo.GetObject again.
    ''' </summary>
    Public ReadOnly Property Currency() As CurrencyDetailInfo
        Get
            If Not FieldManager.FieldExists(_CurrencyProperty) _
            Then LoadProperty(_CurrencyProperty, CurrencyDetailInfo.GetObject(_CurrencyId))
            Return GetProperty(_CurrencyProperty)
        End Get
    End Property

    ''' <summary>
    ''' Each of the five account ids (creditors, discounts, tax on invoice, withholding, voluntary)
    ''' is kept as a plain integer from the fetch and follows the same lazy pattern as Currency. The
    ''' matching AccountDetailInfo is fetched on the first read of its property and then kept in the
    ''' field manager.
    ''' </summary>
    Private _CreditorsControlID As Integer
    Private Shared ReadOnly _CreditorsControlProperty As PropertyInfo(Of AccountDetailInfo) = RegisterProperty(Of AccountDetailInfo)(Function(c) c.CreditorsControl)
    Public ReadOnly Property CreditorsControl() As AccountDetailInfo
        Get
            If Not FieldManager.FieldExists(_CreditorsControlProperty) _
            Then LoadProperty(_CreditorsControlProperty, AccountDetailInfo.GetObject(_CreditorsControlID))
            Return GetProperty(_CreditorsControlProperty)
        End Get
    End Property
    Private _DiscountsControlId As Integer
    Private Shared ReadOnly _DiscountsControlProperty As PropertyInfo(Of AccountDetailInfo) = RegisterProperty(Of AccountDetailInfo)(Function(c) c.DiscountsControl)
    Public ReadOnly Property DiscountsControl() As AccountDetailInfo
        Get
            If Not FieldManager.FieldExists(_DiscountsControlProperty) _
            Then LoadProperty(_DiscountsControlProperty, AccountDetailInfo.GetObject(_DiscountsControlId))
            Return GetProperty(_DiscountsControlProperty)
        End Get
    End Property

    Private _TaxOnInvoiceControlId As Integer
    Private Shared ReadOnly _TaxOnInvoiceControlProperty As PropertyInfo(Of AccountDetailInfo) = RegisterProperty(Of AccountDetailInfo)(Function(c) c.TaxOnInvoiceControl)
    Public ReadOnly Property TaxOnInvoiceControl() As AccountDetailInfo
        Get
            If Not FieldManager.FieldExists(_TaxOnInvoiceControlProperty) _
            Then LoadProperty(_TaxOnInvoiceControlProperty, AccountDetailInfo.GetObject(_TaxOnInvoiceControlId))
            Return GetProperty(_TaxOnInvoiceControlProperty)
        End Get
    End Property
    Private _WithHoldingControlId As Integer
    Private Shared ReadOnly _WithHoldingControlProperty As PropertyInfo(Of AccountDetailInfo) = RegisterProperty(Of AccountDetailInfo)(Function(c) c.WithHoldingControl)
    Public ReadOnly Property WithHoldingControl() As AccountDetailInfo
        Get
            If Not FieldManager.FieldExists(_WithHoldingControlProperty) _
            Then LoadProperty(_WithHoldingControlProperty, AccountDetailInfo.GetObject(_WithHoldingControlId))
            Return GetProperty(_WithHoldingControlProperty)
        End Get
    End Property
    Private _VoluntaryControlId As Integer
    Private Shared ReadOnly _VoluntaryControlProperty As PropertyInfo(Of AccountDetailInfo) = RegisterProperty(Of AccountDetailInfo)(Function(c) c.VoluntaryControl)
    Public ReadOnly Property VoluntaryControl() As AccountDetailInfo
        Get
            If Not FieldManager.FieldExists(_VoluntaryControlProperty) _
            Then LoadProperty(_VoluntaryControlProperty, AccountDetailInfo.GetObject(_VoluntaryControlId))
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
    ''' Starts False and is set True only when DataPortal_Fetch reads a row. If no row matches,
    ''' every property keeps its default, and the lazy properties would be built from ids of 0.
    ''' </summary>
    Private _isValid As Boolean = False
    Public ReadOnly Property IsValid() As Boolean
        Get
            Return _isValid
        End Get
    End Property

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Private, so instances come only through GetObject and the data portal.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' The data portal creates the instance and runs DataPortal_Fetch with the id wrapped in
    ''' SingleCriteria.
    ''' </summary>
    Public Overloads Shared Function GetObject(Id As Int32) As SupplierGroupDetailInfo
        Return DataPortal.Fetch(Of SupplierGroupDetailInfo)(New SingleCriteria(Of SupplierGroupDetailInfo, Int32)(Id))
    End Function

    Public Overloads Shared Function GetObject(code As String) As SupplierGroupDetailInfo
        ' Resolves the code to a SupplierGroupId with a parameterised scalar query. If no code
        ' matches, the result is Nothing, which GetValueOrDefault turns into 0. The id fetch then
        ' runs with 0, and the object comes back with IsValid False unless a row has that id.
        Dim id As Integer = ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @Code", "SupplierGroupId", "[cr].[SupplierGroup]", "Code"),
                                                "@Code", code).GetValueOrDefault(0)
        Return GetObject(id)
    End Function

    Private Overloads Sub DataPortal_Fetch(criteria As SingleCriteria(Of SupplierGroupDetailInfo, Int32))
        ' The nested Using blocks dispose the reader, the command and the connection manager in
        ' reverse order, even when reading throws.
        Using cm As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using command As SqlClient.SqlCommand = cm.Connection.CreateCommand()
                command.CommandType = CommandType.Text
                command.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @SupplierGroupId", "[cr].[SupplierGroup]", "SupplierGroupId")
                command.Parameters.AddWithValue("@SupplierGroupId", criteria.Value)

                Using dr As New ExtendedSafeDataReader(command.ExecuteReader())
                    With dr
                        ' Only the first returned row is read. When the query returns none,
                        ' nothing is loaded and _isValid stays False.
                        If .Read Then
                            _isValid = True
                            ' The related ids go into plain fields, not managed properties,
                            ' because they become objects only when the matching property is first
                            ' read.
                            _CurrencyId = .GetInteger("CurrencyId")
                            _CreditorsControlID = .GetInteger("CreditorsAccountId")
                            _DiscountsControlId = .GetInteger("DiscountsAccountId")
                            _WithHoldingControlId = .GetInteger("WithholdingAccountId")
                            _TaxOnInvoiceControlId = .GetInteger("TaxOnInvoiceAccountId")
                            _VoluntaryControlId = .GetInteger("VoluntaryAccountId")
                            LoadProperty(_IdProperty, .GetInteger("SupplierGroupId"))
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


End Class
End Namespace
