Imports System.Linq.Expressions
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core
Imports Csla

Namespace JobCosting

    ''' <summary>
    ''' Lookup version of a stage, holding id, code, description and active flag. Id, Code and
    ''' Description serve both ILookupInfo and IWebLookupInfo, while Active serves IWebLookupInfo
    ''' only. It is built only as a child from the current row of a reader.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class StageLookupInfo
        Inherits CalvefenReadOnlyBase(Of StageLookupInfo)
        Implements ILookupInfo, IWebLookupInfo

        ''' <summary>
        ''' One property implements the Id member of both interfaces, so both lookup kinds always
        ''' see the same value.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer _
            Implements ILookupInfo.Id, IWebLookupInfo.Id
            Get
                Return _Id
            End Get
        End Property
        Dim _Id As Integer

        Public ReadOnly Property Code As String _
            Implements ILookupInfo.Code, IWebLookupInfo.Code
            Get
                Return _Code
            End Get
        End Property
        Dim _Code As String

        Public ReadOnly Property Description As String _
            Implements ILookupInfo.Description, IWebLookupInfo.Description
            Get
                Return _Description
            End Get
        End Property
        Dim _Description As String

        ''' <summary>
        ''' Only IWebLookupInfo exposes the active flag; ILookupInfo consumers cannot see it through
        ''' the interface.
        ''' </summary>
        Public ReadOnly Property Active As Boolean Implements IWebLookupInfo.Active
            Get
                Return _Active
            End Get
        End Property
        Dim _Active As Boolean

        Private Sub New()
            'Private Constructor to force use of Factory Methods
        End Sub

        ''' <summary>
        ''' The caller must already have moved the reader onto a row with Read. FetchChild then runs
        ''' Child_Fetch against that row.
        ''' </summary>
        Friend Shared Function GetObject(dr As ExtendedSafeDataReader) As StageLookupInfo
            Return DataPortal.FetchChild(Of StageLookupInfo)(dr)
        End Function

        ''' <summary>
        ''' Reads the same four columns that StageLookupInfoList selects, so a change to either the
        ''' column names or the query must be matched in the other.
        ''' </summary>
        Private Sub Child_Fetch(dr As ExtendedSafeDataReader)

            With dr
                _Id = .GetInteger("StageId")
                _Code = .GetString("Code")
                _Description = .GetString("Description")
                _Active = .GetBoolean("IsActive")
            End With
        End Sub


    End Class

    ''' <summary>
    ''' List of stage lookups. It is loaded either in full or as only the stages changed since a
    ''' given date. The second option lets a caller refresh just the rows modified after its last
    ''' retrieval.
    ''' </summary>
    <Serializable()>
    Public Class StageLookupInfoList
        Inherits CalvefenReadOnlyListBase(Of StageLookupInfoList, StageLookupInfo)


#Region " Factory Methods "

        Private Sub New()
            'Required by CSLA
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Forwards with a Nothing DateTime, which adds no WHERE clause and returns every stage,
        ''' whether active or not.
        ''' </summary>
        Private Sub DataPortal_Fetch()
            DataPortal_Fetch(New SingleCriteria(Of StageLookupInfoList, DateTime?)(Nothing))
        End Sub

        ''' <summary>
        ''' IsReadOnly is off only while rows are added, and list change events are suppressed, so
        ''' bound controls are not notified row by row.
        ''' </summary>
        Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of StageLookupInfoList, DateTime?))

            IsReadOnly = False
            RaiseListChangedEvents = False

            Using ctx = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)

                Using command = ctx.Connection.CreateCommand()
                    command.CommandType = CommandType.Text
                    command.CommandText = String.Format("SELECT {0},{1},{2}, {3} FROM {4} ", _
                                                        "StageId", _
                                                        "Code", _
                                                        "Description", _
                                                        "IsActive", _
                                                        "[jc].[Stage]")

                    ' When a date is supplied, only rows with LastModifiedOn at or after it are
                    ' selected, and the bound boundary is inclusive. For example, with 10:00
                    ' given, a row modified at 10:00 is returned.
                    If criteria.Value.HasValue Then
                        command.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                        command.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If

                    Using dr As New ExtendedSafeDataReader(command.ExecuteReader)

                        ' Adds one StageLookupInfo per row in the order the database returns them,
                        ' since there is no ORDER BY.
                        While dr.Read
                            Add(StageLookupInfo.GetObject(dr))
                        End While

                    End Using
                End Using
            End Using

            ' Locks the list again and turns events back on once the reader is exhausted and the
            ' connection is disposed.
            IsReadOnly = True
            RaiseListChangedEvents = True

        End Sub

#End Region

    End Class

End Namespace
