' Loads every row of [dr].[CustomerDeliveryMethodExport] into a read-only list of customer
' delivery-method records, in the same way as the other export lists. DataPortal_Fetch runs the
' query and passes each row to GetObject and then to Child_Fetch. Only Id is a registered
' property. The other values are read-only auto-properties whose backing fields Child_Fetch sets
' directly.
Imports System.ComponentModel
Imports Calvefen.Vision.Platform.Core
Imports Csla
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core.Data


Namespace Export

<TypeDescriptionProvider(GetType(CalvefenTypeDescriptionProvider(Of CustomerDeliveryMethodExportInfo)))>
Public Class CustomerDeliveryMethodExportInfo
  Inherits CalvefenReadOnlyBase(Of CustomerDeliveryMethodExportInfo)

#Region " Properties "

  ''' <summary>
  ''' Id comes from the CustomerDeliveryMethodId column and is the only value here stored through
  ''' LoadProperty.
  ''' </summary>
  Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
  Public Overrides ReadOnly Property Id As Integer
    Get
      Return ReadProperty(_IdProperty)
    End Get
  End Property

  ''' <summary>
  ''' The read-only auto-properties that follow have no setter, and only Child_Fetch assigns them,
  ''' through their underscore-prefixed backing fields.
  ''' </summary>
  Public ReadOnly Property Customer As String

  Public ReadOnly Property CustomerName As String


  Public ReadOnly Property DeliveryMethod As String

  Public ReadOnly Property DeliveryMethodDescription As String


  Public ReadOnly Property AccountNumber As String


  ''' <summary>
  ''' Priority is read with GetInteger from the Priority column.
  ''' </summary>
  Public ReadOnly Property Priority As Integer

#End Region

#Region " Base Overrides "

#End Region

#Region " Constructors "

#End Region

#Region " Factory Methods "

  Friend Shared Function GetObject(dr As ExtendedSafeDataReader) As CustomerDeliveryMethodExportInfo
    Return DataPortal.FetchChild(Of CustomerDeliveryMethodExportInfo)(dr)
  End Function

#End Region

#Region " Data Access "

  ''' <summary>
  ''' Values are looked up by column name, so the view's column names must match these strings.
  ''' </summary>
  Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
    With edr
      LoadProperty(_IdProperty, .GetInteger("CustomerDeliveryMethodId"))
      _Customer = .GetString("Customer")
      _CustomerName = .GetString("CustomerName")
      _DeliveryMethod = .GetString("DeliveryMethod")
      _DeliveryMethodDescription = .GetString("DeliveryMethodDescription")
      _AccountNumber = .GetString("AccountNumber")
      _Priority = .GetInteger("Priority")
    End With
  End Sub

#End Region

End Class

Public Class CustomerDeliveryMethodExportInfoList
  Inherits CalvefenReadOnlyListBase(Of CustomerDeliveryMethodExportInfoList, CustomerDeliveryMethodExportInfo)

#Region " Constructors "
  Private Sub New()

  End Sub
#End Region

#Region " Data Access "

  ''' <summary>
  ''' The fill follows the same unlock, suspend events, read all rows, relock order as the contract
  ''' export list.
  ''' </summary>
  Private Sub DataPortal_Fetch()

    IsReadOnly = False
    RaiseListChangedEvents = False

    Using cnm As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
      Using cmd As SqlCommand = cnm.Connection.CreateCommand

        cmd.CommandType = CommandType.Text
        cmd.CommandTimeout = Database.DefaultReportCommandTimeOut
        ' This query reads every row, with no filter or parameters.
        cmd.CommandText = String.Format("SELECT * from {0}", "[dr].[CustomerDeliveryMethodExport]")

        Using edr As ExtendedSafeDataReader = New ExtendedSafeDataReader(cmd.ExecuteReader)
          While edr.Read
            Add(CustomerDeliveryMethodExportInfo.GetObject(edr))
          End While
        End Using
      End Using
    End Using

    IsReadOnly = True
    RaiseListChangedEvents = True

  End Sub

#End Region

End Class
End Namespace
