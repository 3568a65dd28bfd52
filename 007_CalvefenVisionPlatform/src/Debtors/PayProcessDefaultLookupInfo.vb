' Loads pay-process default rows as read-only lookup items.
' PayProcessDefaultLookupInfoList.DataPortal_Fetch runs a single text query against
' [dr].[PayProcessDefault], and for each row it hands the reader to
' PayProcessDefaultLookupInfo.GetObject. That call's Child_Fetch copies four columns into private
' fields. Each item also exposes its Description as the lookup Code, and the list carries a cache
' repository named "DebtorDefaults".
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports System.ComponentModel
Imports Calvefen.Vision.Platform.Core

Namespace Debtors


    <Serializable()> _
    Public NotInheritable Class PayProcessDefaultLookupInfo
        Inherits Calvefen.Vision.Platform.Core.CalvefenReadOnlyBase(Of PayProcessDefaultLookupInfo)
        Implements ILookupInfo

#Region "Properties"

        Private _Id As Integer
        Public Overrides ReadOnly Property Id() As Integer Implements ILookupInfo.Id
            Get
                Return Me._Id
            End Get
        End Property

        Private _Description As String
        Public ReadOnly Property Description() As String Implements ILookupInfo.Description
            Get
                Return Me._Description
            End Get
        End Property

#End Region

        Private Sub New()


        End Sub

        ''' <summary>
        ''' Expects the reader to already be positioned on a row. It reads only that row, and the
        ''' list's loop does the advancing.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As Platform.Core.Data.ExtendedSafeDataReader) As PayProcessDefaultLookupInfo
            Return DataPortal.FetchChild(Of PayProcessDefaultLookupInfo)(edr)
        End Function


#Region "Shared Properties"

        ''' <summary>
        ''' Private, so Code is reachable only through ILookupInfo, where it returns the same text
        ''' as Description.
        ''' </summary>
        Private ReadOnly Property Code() As String Implements ILookupInfo.Code
            Get
                Return Description
            End Get
        End Property

#End Region

        ''' <summary>
        ''' Loaded from IsActive. The list's query has no WHERE clause, so inactive rows are loaded
        ''' too and callers must filter on this themselves.
        ''' </summary>
        Private _Active As Boolean
        Public ReadOnly Property Active() As Boolean
            Get
                Return Me._Active

            End Get
        End Property


        Private _PaymentType As Enumerations.PayProcessDefaultAccountType
        Public ReadOnly Property PaymentType() As Enumerations.PayProcessDefaultAccountType
            Get
                Return Me._PaymentType

            End Get
        End Property

        ''' <summary>
        ''' The column names read here must match the names selected in the list's query, or the
        ''' read for that column cannot find it.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As Platform.Core.Data.ExtendedSafeDataReader)

            With edr
                Me._Id = .GetInteger("PayProcessDefaultId")
                Me._Description = .GetString("Description")
                Me._Active = .GetBoolean("IsActive")
                Me._PaymentType = .GetEnum(Of PayProcessDefaultAccountType)("PaymentType")
            End With
        End Sub
    End Class


    <Serializable()> _
    Public NotInheritable Class PayProcessDefaultLookupInfoList
        Inherits Core.CalvefenReadOnlyListBase(Of PayProcessDefaultLookupInfoList, PayProcessDefaultLookupInfo)

        ''' <summary>
        ''' Exposed through CacheProperities under the name "DebtorDefaults".
        ''' </summary>
        Private _CacheProperties As New Core.Cache.CacheRepository("DebtorDefaults", Nothing)
        Friend Overrides ReadOnly Property CacheProperities() As Core.Cache.CacheRepository
            Get
                Return Me._CacheProperties

            End Get
        End Property

        Private Sub New()

        End Sub

#Region "Data Access"

        ''' <summary>
        ''' Delegates with a null date criteria. The overload below never reads the criteria value,
        ''' so both overloads return the same rows.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch()

            DataPortal_Fetch(New SingleCriteria(Of PayProcessDefaultLookupInfoList, Nullable(Of DateTime))(Nothing))

        End Sub

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of PayProcessDefaultLookupInfoList, Nullable(Of DateTime)))

            ' Unlocks the list so Add can run, and silences change notifications for the bulk
            ' load; both are switched back after the loop.
            MyBase.IsReadOnly = False
            Me.RaiseListChangedEvents = False
            Using conn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = conn.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    ' Every placeholder is filled from fixed literals. Rows sort by SortOrder and
                    ' then by Description, so two rows sharing a SortOrder of 1 come out in
                    ' alphabetical order of Description.
                    cmd.CommandText = String.Format("SELECT {0}, 
                                     {1}, 
                                     {2},
                                     {3}
                                FROM {4}
                            ORDER BY {5} , {6} ASC", "PayProcessDefaultId", _
                                     "Description", _
                                     "IsActive", _
                                     "PaymentType", _
                                     "[dr].[PayProcessDefault]", _
                                     "SortOrder", _
                                     "Description")


                    ' Each successful Read moves to the next row and yields one item, so the list
                    ' holds exactly one entry per returned row.
                    Using edr As New Platform.Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                        While edr.Read
                            Me.Add(PayProcessDefaultLookupInfo.GetObject(edr))
                        End While

                    End Using
                End Using
            End Using
            ' Relocks the list once loading finishes, so callers cannot add or remove items.
            MyBase.IsReadOnly = True

            Me.RaiseListChangedEvents = True


        End Sub

#End Region

    End Class


End Namespace
