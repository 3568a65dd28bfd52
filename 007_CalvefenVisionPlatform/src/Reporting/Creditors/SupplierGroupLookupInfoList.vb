' Supplies the check-list lookups for supplier sort codes and supplier groups. Each list's
' DataPortal_Fetch opens a platform connection, builds a plain-text SELECT and optionally keeps
' only rows modified since a given date. It then adds one item per row, each built by GetObject
' through DataPortal.FetchChild into the item's Child_Fetch. The lists clear IsReadOnly while
' adding and set it back after reading. The sort-code list begins with a '(None)' item of Id -1
' and reads only rows with SupplierActive = 1, while the group list reads every group and keeps
' each row's IsActive flag.
Option Strict On
Option Explicit On

Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core
Imports System.Data.SqlClient
Imports Csla

Namespace Reporting.Creditors

  ''' <summary>
  ''' Holds a supplier sort code item with core details
  ''' </summary>
  ''' <remarks></remarks>
  <Serializable()>
  Public NotInheritable Class SupplierSortCodeLookupInfo
    Inherits CalvefenReadOnlyBase(Of SupplierSortCodeLookupInfo)
    Implements IComboCheckedList

#Region " Business Methods "

    Private _Id As Integer
    Public Overrides ReadOnly Property Id() As Integer Implements IComboCheckedList.Id
      Get
        Return _Id
      End Get
    End Property

    Private _code As String
    Public ReadOnly Property Code() As String Implements IComboCheckedList.Code
      Get
        Return _code
      End Get
    End Property

    Private _description As String
    Public ReadOnly Property Description() As String Implements IComboCheckedList.Description
      Get
        Return _description
      End Get
    End Property

    ''' <summary>
    ''' Returns True in every case: the fetch reads only sort codes with SupplierActive = 1, and the
    ''' '(None)' item has no flag of its own.
    ''' </summary>
    Public ReadOnly Property Active As Boolean Implements IComboCheckedList.Active
      Get
        Return True
      End Get
    End Property
#End Region

#Region " Factory Methods "

    Private Sub New()
      'Private constructor to disable direct construction
    End Sub

    Friend Shared Function NewObject() As SupplierSortCodeLookupInfo
      ' The only item not read from the database; it has Id -1 and '(None)' as both code and
      ' description.
      Return New SupplierSortCodeLookupInfo() With {._Id = -1, ._code = "(None)", ._description = "(None)"}
    End Function

    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As SupplierSortCodeLookupInfo
      ' FetchChild runs the private Child_Fetch below on the same reader, which the list's loop
      ' has positioned on the current row.
      Return DataPortal.FetchChild(Of SupplierSortCodeLookupInfo)(dr)
    End Function

#End Region

#Region " Data Access "

    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
      With edr
        ' These column names must match the SELECT built in SupplierSortCodeLookupInfoList.
        _Id = .GetInteger("SortCodeId")
        _code = .GetString("Code")
        _description = .GetString("Description")
      End With
    End Sub

#End Region

  End Class

  <Serializable()>
  Public NotInheritable Class SupplierSortCodeLookupInfoList
    Inherits CalvefenReadOnlyListBase(Of SupplierSortCodeLookupInfoList, SupplierSortCodeLookupInfo)

#Region " Factory Methods "

    Private Sub New()
      'Private constructor to disable direct construction
    End Sub

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Load the list of available supplier sort codes from the database
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub DataPortal_Fetch()
      ' The parameterless fetch passes a Nothing date, so HasValue is False and every active sort
      ' code is read.
      Me.DataPortal_Fetch(New SingleCriteria(Of SupplierSortCodeLookupInfoList, Date?)(Nothing))
    End Sub
    Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of SupplierSortCodeLookupInfoList, Date?))

      ' The list is read-only to callers and is opened only while its items are added.
      IsReadOnly = False

      ' Must always insert an entry for 'None' selection
      Add(SupplierSortCodeLookupInfo.NewObject)

      Using mainConnection = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using command As SqlCommand = mainConnection.Connection.CreateCommand

          With command
            .CommandType = CommandType.Text
            ' Produces 'SELECT SortCodeId, Code, Description FROM [cm].[SortCode] WHERE
            ' SupplierActive = 1'; since a WHERE already exists, the date filter below is joined
            ' with AND.
            .CommandText = String.Format("SELECT {0}, {1}, {2} FROM {3} WHERE {4} = 1",
              "SortCodeId",
              "Code",
              "Description",
              "[cm].[SortCode]",
              "SupplierActive")

            If criteria.Value.HasValue Then
              ' With a date, only codes whose LastModifiedOn is on or after it follow the '(None)'
              ' item; the date is passed as a parameter, not written into the text.
              .CommandText &= String.Format(" AND {0} >= @LastRetrievalDate", "LastModifiedOn")
              .Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
            End If
          End With

          Using dr As New ExtendedSafeDataReader(command.ExecuteReader)
            While dr.Read
              Add(SupplierSortCodeLookupInfo.GetObject(dr))
            End While
          End Using

        End Using
      End Using
      IsReadOnly = True

    End Sub

#End Region

  End Class

  ''' <summary>
  ''' Holds a supplier group item with core details
  ''' </summary>
  ''' <remarks></remarks>
  <Serializable()>
  Public NotInheritable Class SupplierGroupLookupInfo
    Inherits Core.CalvefenReadOnlyBase(Of SupplierGroupLookupInfo)
    Implements IComboCheckedList

#Region " Business Methods "

    Private _Id As Integer
    Public Overrides ReadOnly Property Id() As Integer Implements IComboCheckedList.Id
      Get
        Return _Id
      End Get
    End Property

    Private _code As String
    Public ReadOnly Property Code() As String Implements IComboCheckedList.Code
      Get
        Return _code
      End Get
    End Property

    Private _description As String
    Public ReadOnly Property Description() As String Implements IComboCheckedList.Description
      Get
        Return _description
      End Get
    End Property

    Private _active As Boolean
    ''' <summary>
    ''' Comes from the row's IsActive, so inactive groups are listed too, and callers can tell them
    ''' apart.
    ''' </summary>
    Public ReadOnly Property Active As Boolean Implements IComboCheckedList.Active
      Get
        Return _active
      End Get
    End Property

#End Region

#Region " Factory Methods "

    Private Sub New()
      'Private constructor to disable direct construction
    End Sub

    Friend Shared Function GetObject(ByVal dr As Core.Data.ExtendedSafeDataReader) As SupplierGroupLookupInfo
      Return DataPortal.FetchChild(Of SupplierGroupLookupInfo)(dr)
    End Function

#End Region

#Region " Data Access "

    Private Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader)
      With edr
        _Id = .GetInteger("SupplierGroupId")
        _code = .GetString("Code")
        _description = .GetString("Description")
        _active = .GetBoolean("IsActive")
      End With
    End Sub

#End Region

  End Class

  <Serializable()> _
  Public NotInheritable Class SupplierGroupLookupInfoList
    Inherits CalvefenReadOnlyListBase(Of SupplierGroupLookupInfoList, SupplierGroupLookupInfo)

#Region " Factory Methods "

    Private Sub New()
      'Private constructor to disable direct construction
    End Sub

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Load the list of available supplier groups from the database
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub DataPortal_Fetch()
      ' Same Nothing-date pattern: with no date, every supplier group is read.
      Me.DataPortal_Fetch(New SingleCriteria(Of SupplierGroupLookupInfoList, Date?)(Nothing))
    End Sub
    Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of SupplierGroupLookupInfoList, Date?))
      ' No '(None)' item is added here, unlike the sort-code list, so the first item is the first
      ' row read.
      IsReadOnly = False

      Using mainConnection = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using command As SqlCommand = mainConnection.Connection.CreateCommand

          With command
            .CommandType = CommandType.Text
            ' There is no base filter here, so the optional date test below opens the WHERE clause
            ' itself.
            .CommandText = String.Format("SELECT {0}, {1}, {2}, {3} FROM {4}",
              "SupplierGroupId",
              "Code",
              "Description",
              "IsActive",
              "[cr].[SupplierGroup]")

            If criteria.Value.HasValue Then
              .CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
              .Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
            End If
          End With

          Using dr As New ExtendedSafeDataReader(command.ExecuteReader)
            While dr.Read
              Add(SupplierGroupLookupInfo.GetObject(dr))
            End While
          End Using

        End Using
      End Using
      IsReadOnly = True

    End Sub

#End Region

  End Class

End Namespace
