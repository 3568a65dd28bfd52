' Loads area rows from [sv].[Area] into a read-only list of lookup items, each exposing id, code,
' description and active flag through several lookup interfaces. The list's fetch opens a platform
' connection, builds the query and reads the rows in order. For each row it asks
' AreaLookupInfo.GetObject for a child item, which copies four columns in Child_Fetch. The list is
' opened for changes only while it is being filled.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Reporting
Imports Csla
Imports System.Linq.Expressions

Namespace Service

    <Serializable()>
    Public NotInheritable Class AreaLookupInfo
        Inherits CalvefenReadOnlyBase(Of AreaLookupInfo)
        Implements ILookupInfo
        Implements IComboCheckedList
        Implements IWebLookupInfo

#Region " Properties "

        Public Overrides ReadOnly Property Id As Integer Implements ILookupInfo.Id, IComboCheckedList.Id, IWebLookupInfo.Id

        Public ReadOnly Property Code As String Implements ILookupInfo.Code, IComboCheckedList.Code, IWebLookupInfo.Code

        Public ReadOnly Property Description As String Implements ILookupInfo.Description, IComboCheckedList.Description, IWebLookupInfo.Description

        Public ReadOnly Property Active As Boolean Implements IComboCheckedList.Active, IWebLookupInfo.Active

#End Region

#Region " Constructors "

        Private Sub New()
        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Builds one item from the reader's current row through the data portal's child fetch,
        ''' which calls Child_Fetch with the same reader; the caller must already have advanced the
        ''' reader with Read.
        ''' </summary>
        Friend Shared Function GetObject(
        ByVal dr As ExtendedSafeDataReader) As AreaLookupInfo
            Return DataPortal.FetchChild(Of AreaLookupInfo)(New Object() {dr})
        End Function

#End Region

#Region " Data Access "

        Private Sub Child_Fetch(
        ByVal edr As ExtendedSafeDataReader)

            With edr

                ' Column names must match the [sv].[Area] result; each value goes straight into a
                ' read-only property's backing field, so the item does not change after this
                ' fetch.
                _Id = .GetInteger("AreaId")
                _Code = .GetString("Code")
                _Description = .GetString("Description")
                _Active = .GetBoolean("IsActive")

            End With

        End Sub

#End Region

    End Class

    <Serializable()>
    Public NotInheritable Class AreaLookupInfoList
        Inherits CalvefenReadOnlyListBase(Of AreaLookupInfoList, AreaLookupInfo)

#Region " Constructors "

        Private Sub New()
        End Sub

#End Region

#Region " Factory Methods "

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Loads a collection of item type objects.
        ''' </summary>
        Private Sub DataPortal_Fetch()
            ' With no criteria, a null date is passed, which leaves out the WHERE clause and loads
            ' every area row.
            DataPortal_Fetch(New SingleCriteria(Of AreaLookupInfoList, Date?)(Nothing))
        End Sub

        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of AreaLookupInfoList, Date?))

            ' The list is read-only to callers, so it is unlocked and its change events are muted
            ' while items are added; without unlocking, Add would be refused.
            MyBase.IsReadOnly = False
            MyBase.RaiseListChangedEvents = False

            Using connManager = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using command = connManager.Connection.CreateCommand

                    command.CommandType = CommandType.Text
                    command.CommandText = String.Format("SELECT * FROM {0}", "[sv].[Area]")

                    ' A date limits the result to rows modified on or after it, so a criteria of a
                    ' given day returns only areas whose LastModifiedOn falls on that day or
                    ' later; the date is sent as a command parameter rather than written into the
                    ' SQL text.
                    If criteria.Value.HasValue Then
                        command.CommandText += String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                        command.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If

                    Using dr As New ExtendedSafeDataReader(command.ExecuteReader)
                        While dr.Read
                            Me.Add(AreaLookupInfo.GetObject(dr))
                        End While
                    End Using

                End Using

            End Using

            ' Locks the list again and turns change events back on once every row has been added.
            MyBase.IsReadOnly = True
            MyBase.RaiseListChangedEvents = True

        End Sub

#End Region

    End Class

End Namespace
