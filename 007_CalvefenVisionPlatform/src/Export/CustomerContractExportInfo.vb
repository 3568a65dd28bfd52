' Loads every row of [dr].[CustomerContractExport] into a read-only list of read-only
' customer-contract records. The list's DataPortal_Fetch opens a platform company connection and
' runs the query. It then passes each reader row to GetObject, which goes through
' DataPortal.FetchChild to Child_Fetch, where named columns are copied into registered properties.
' The list is unlocked, with change events off, only while it is being filled.
Imports System.ComponentModel
Imports Calvefen.Vision.Platform.Core
Imports Csla
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core.Data

Namespace Export

<TypeDescriptionProvider(GetType(CalvefenTypeDescriptionProvider(Of CustomerContractExportInfo)))>
Public Class CustomerContractExportInfo
  Inherits CalvefenReadOnlyBase(Of CustomerContractExportInfo)

#Region " Properties "

  ''' <summary>
  ''' Id is kept in a registered property filled from the CustomerContractId column, and it
  ''' overrides the base class's Id.
  ''' </summary>
  Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
  Public Overrides ReadOnly Property Id As Integer
    Get
      Return ReadProperty(_IdProperty)
    End Get
  End Property

  ''' <summary>
  ''' Code has no storage of its own and is derived from Id on each read, so an Id of 42 gives "42".
  ''' </summary>
  Public ReadOnly Property Code As String
    Get
      Return Id.ToString()
    End Get
  End Property

  Private Shared ReadOnly _CustomerProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Customer)

  Public ReadOnly Property Customer As String
    Get
      Return ReadProperty(_CustomerProperty)
    End Get
  End Property

  Private Shared ReadOnly _CustomerNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CustomerName)

  Public ReadOnly Property CustomerName As String
    Get
      Return ReadProperty(_CustomerNameProperty)
    End Get
  End Property

  Private Shared ReadOnly _ContractProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Contract)

  Public ReadOnly Property Contract As String
    Get
      Return ReadProperty(_ContractProperty)
    End Get
  End Property

  Private Shared ReadOnly _ContractDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ContractDescription)

  Public ReadOnly Property ContractDescription As String
    Get
      Return ReadProperty(_ContractDescriptionProperty)
    End Get
  End Property

  Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.StartDate)

  Public ReadOnly Property StartDate As DateTime
    Get
      Return ReadProperty(_StartDateProperty)
    End Get
  End Property

  Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.EndDate)

  Public ReadOnly Property EndDate As DateTime
    Get
      Return ReadProperty(_EndDateProperty)
    End Get
  End Property

#End Region

#Region " Base Overrides "

#End Region

#Region " Constructors "

#End Region

#Region " Factory Methods "

  ''' <summary>
  ''' This is reached only from the list's fetch loop, and the reader must already be on a row
  ''' because Child_Fetch reads the current row.
  ''' </summary>
  Friend Shared Function GetObject(dr As ExtendedSafeDataReader) As CustomerContractExportInfo

    Return DataPortal.FetchChild(Of CustomerContractExportInfo)(dr)

  End Function

#End Region

#Region " Data Access "

  ''' <summary>
  ''' The column names here must match those returned by the list's SELECT *, because each value is
  ''' looked up by name.
  ''' </summary>
  Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

    With edr
      LoadProperty(_IdProperty, .GetInteger("CustomerContractId"))
      LoadProperty(_CustomerProperty, .GetString("Customer"))
      LoadProperty(_CustomerNameProperty, .GetString("CustomerName"))
      LoadProperty(_ContractProperty, .GetString("Contract"))
      LoadProperty(_ContractDescriptionProperty, .GetString("ContractDescription"))
      LoadProperty(_StartDateProperty, .GetDateTime("StartDate"))
      LoadProperty(_EndDateProperty, .GetDateTime("EndDate"))
    End With

  End Sub

#End Region

End Class

''' <summary>
''' This is a read-only collection filled once by DataPortal_Fetch with one
''' CustomerContractExportInfo per row.
''' </summary>
Public Class CustomerContractExportInfoList
  Inherits CalvefenReadOnlyListBase(Of CustomerContractExportInfoList, CustomerContractExportInfo)

#Region " Constructors "
  ''' <summary>
  ''' The constructor is private so instances are created through the data portal, which then calls
  ''' DataPortal_Fetch.
  ''' </summary>
  Private Sub New()

  End Sub
#End Region

#Region " Data Access "

  Private Sub DataPortal_Fetch()

    ' The list is unlocked so Add is accepted, and list-changed events are off so filling it does
    ' not raise one event per row.
    IsReadOnly = False
    RaiseListChangedEvents = False

    Using cnm As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
      Using cmd As SqlCommand = cnm.Connection.CreateCommand

        cmd.CommandType = CommandType.Text
        ' The report timeout is used here rather than the default command timeout.
        cmd.CommandTimeout = Database.DefaultReportCommandTimeOut
        ' This yields "SELECT * from [dr].[CustomerContractExport]", with no filter or parameters,
        ' so every row is read.
        cmd.CommandText = String.Format("SELECT * from {0}", "[dr].[CustomerContractExport]")

        ' The reader, command and connection manager are disposed in reverse order when their
        ' Using blocks end.
        Using edr As ExtendedSafeDataReader = New ExtendedSafeDataReader(cmd.ExecuteReader)
          While edr.Read
            Add(CustomerContractExportInfo.GetObject(edr))
          End While
        End Using
      End Using
    End Using

    ' If the query throws, these lines are not reached and the exception propagates out of the
    ' fetch.
    IsReadOnly = True
    RaiseListChangedEvents = True

  End Sub
#End Region

End Class
End Namespace
