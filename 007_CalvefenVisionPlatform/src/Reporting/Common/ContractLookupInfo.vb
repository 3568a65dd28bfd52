' Loads contract rows from the platform database into a read-only list of lookup items for combo
' and checked-list controls. ContractLookupInfoList runs the query and hands the reader for each
' row to ContractLookupInfo.GetObject. Child_Fetch then copies four columns into private fields,
' which the IComboCheckedList properties expose. The list is writable only while the fetch is
' filling it. A null date criterion returns every contract, and a set date returns only rows
' modified on or after it.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Reporting.Common

    ''' <summary>
    ''' Read-only and cached list of Contracts
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class ContractLookupInfo :
        Inherits CalvefenReadOnlyBase(Of ContractLookupInfo) : Implements IComboCheckedList

#Region "Business Properties"

        ''' <summary>
        ''' Filled only by Child_Fetch, and no member of this class changes them afterwards, so an
        ''' item is fixed once it is loaded.
        ''' </summary>
        Private _Id As Integer
        Private _Description As String
        Private _Code As String
        Private _Active As Boolean
#End Region

#Region "Factory Methods"

        ''' <summary>
        ''' Private so that instances come only from the data portal through GetObject.
        ''' </summary>
        Private Sub New()
            'prevent direct creation
        End Sub

        Friend Shared Function GetObject(dr As ExtendedSafeDataReader) As ContractLookupInfo
            ' The reader must already be on a row, because FetchChild creates the item and runs
            ' Child_Fetch against that current row.
            Return DataPortal.FetchChild(Of ContractLookupInfo)(dr)
        End Function

#End Region

#Region "DataPortal Code"

        ''' <summary>
        ''' These column names must match the SELECT in ContractLookupInfoList.DataPortal_Fetch, so
        ''' renaming a column in one place without the other breaks the read.
        ''' </summary>
        Private Sub Child_Fetch(edr As ExtendedSafeDataReader)
            With edr
                _Id = .GetInteger("ContractId")
                _Code = .GetString("Code")
                _Description = .GetString("Description")
                _Active = .GetBoolean("IsActive")
            End With
        End Sub

#End Region

#Region "IComboCheckedList Implementation"

        ''' <summary>
        ''' Overrides the base class Id and also satisfies the interface, so one field serves both.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer Implements IComboCheckedList.Id
            Get
                Return _Id
            End Get
        End Property

        Public ReadOnly Property Description() As String Implements IComboCheckedList.Description
            Get
                Return _Description
            End Get
        End Property

        Public ReadOnly Property Code() As String Implements IComboCheckedList.Code
            Get
                Return _Code
            End Get
        End Property

        Public ReadOnly Property Active() As Boolean Implements IComboCheckedList.Active
            Get
                Return _Active
            End Get
        End Property

#End Region

    End Class

    ''' <summary>
    ''' Read-only and cached list of Contract
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class ContractLookupInfoList :
        Inherits CalvefenReadOnlyListBase(Of ContractLookupInfoList, ContractLookupInfo)

#Region "Factory Methods"

        Private Sub New()
            'prevent direct creation
        End Sub

        ''' <summary>
        ''' Passes a criterion holding Nothing, so the whole table is read with no date filter.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch()
            DataPortal_Fetch(New SingleCriteria(Of ContractLookupInfoList, Nullable(Of DateTime))(Nothing))
        End Sub

        Private Overloads Sub DataPortal_Fetch(criteria As SingleCriteria(Of ContractLookupInfoList, Nullable(Of DateTime)))
            ' The list must be writable while rows are added and is locked again at the end.
            ' List-changed events are switched off so bound controls are not notified once per
            ' row.
            IsReadOnly = False
            RaiseListChangedEvents = False
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand()
                    cmd.CommandType = CommandType.Text
                    ' The column and table names are fixed literals placed by String.Format.
                    cmd.CommandText = String.Format("SELECT {0}, 
                                     {1},
                                     {2}, 
                                     {3} 
                              FROM {4}",
                              "ContractId",
                              "Code",
                              "Description",
                              "IsActive",
                              "[cm].[Contract]")

                    ' With a date such as the start of a month, only contracts whose
                    ' LastModifiedOn is at or after that moment come back, which suits refreshing
                    ' a cached list. The date is sent as a parameter, not as text.
                    If criteria.Value.HasValue Then
                        cmd.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate",
                                                                                         "LastModifiedOn")
                        cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If

                    ' Rows are added in the order the server returns them, since no ORDER BY is
                    ' given.
                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader())
                        While dr.Read()
                            Add(ContractLookupInfo.GetObject(dr))
                        End While
                    End Using
                End Using
            End Using
            ' Restores the read-only state and notifications only after the reader and the
            ' connection have been disposed.
            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

#End Region

    End Class
End Namespace
