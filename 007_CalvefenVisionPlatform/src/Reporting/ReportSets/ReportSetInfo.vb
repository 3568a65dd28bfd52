Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Data.SqlClient
Imports Csla

Namespace Reporting.ReportSets

    ''' <summary>
    ''' Read-only entry describing one report set, built either from a database row or as the fixed
    ''' maintenance entry.
    ''' </summary>
    <Serializable> _
    Public Class ReportSetInfo
        Inherits CalvefenReadOnlyBase(Of ReportSetInfo)

#Region " Properties "

        Private _Id As Integer
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return _Id
            End Get
        End Property

        Private _name As String
        Public ReadOnly Property Name() As String
            Get
                Return _name
            End Get
        End Property

        Private _groupName As String
        Public ReadOnly Property GroupName() As String
            Get
                Return _groupName
            End Get
        End Property

        Private _isMaintenanceItem As Boolean
        Public ReadOnly Property IsMaintenanceItem() As Boolean
            Get
                Return _isMaintenanceItem
            End Get
        End Property

#End Region

#Region " Factory Methods "

        Private Sub New()
            ' require use of factory methods
        End Sub

        ''' <summary>
        ''' DataPortal routes this call to the Child_Fetch overload that takes a reader, so the
        ''' reader must already sit on a row whose columns are then copied.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As ReportSetInfo
            Return DataPortal.FetchChild(Of ReportSetInfo)(dr)
        End Function

        ''' <summary>
        ''' With no argument, DataPortal runs the parameterless Child_Fetch, which builds the fixed
        ''' entry without touching the database.
        ''' </summary>
        Friend Shared Function GetMaintenanceObject() As ReportSetInfo
            Return DataPortal.FetchChild(Of ReportSetInfo)()
        End Function

        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                Me._Id = .GetInteger("ReportSetId")
                Me._name = .GetString("Name")
                Me._groupName = .GetString("GroupName")
                Me._isMaintenanceItem = False
            End With
        End Sub

        ''' <summary>
        ''' Id 0 and the literal name describe the "Add Report Set" entry, and IsMaintenanceItem set
        ''' to True is the flag that tells it apart from database rows.
        ''' </summary>
        Private Sub Child_Fetch()
            Me._Id = 0
            Me._name = "Add Report Set"
            Me._groupName = "Maintenance"
            Me._isMaintenanceItem = True
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Read-only list pairing the maintenance entry with every row of the report set table.
    ''' </summary>
    <Serializable> _
    Public Class ReportSetInfoList
        Inherits CalvefenReadOnlyListBase(Of ReportSetInfoList, ReportSetInfo)

#Region " Factory Methods "

        Private Sub New()
            ' require use of factory methods
        End Sub

        ''' <summary>
        ''' The list is unlocked and change events are muted while it fills, and both are restored
        ''' at the end; the maintenance entry is added first, so it is always at index 0.
        ''' </summary>
        Private Sub DataPortal_Fetch()
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False
            ' Add the Maintenance Item
            Me.Add(ReportSetInfo.GetMaintenanceObject)
            Using ctx = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = ctx.Connection.CreateCommand
                    ' Set Command Parameters
                    With cmd
                        .CommandType = CommandType.Text
                        ' These column names must match those Child_Fetch reads; with no ORDER BY,
                        ' rows follow the order the server returns, and an empty table leaves only
                        ' the maintenance entry.
                        .CommandText = String.Format("SELECT {0},{1},{2} FROM {3}", "ReportSetId", "Name", "GroupName", "[rpt].[ReportSet]")
                        ' Execute Command
                        Using dr As New ExtendedSafeDataReader(.ExecuteReader)
                            While dr.Read
                                Me.Add(ReportSetInfo.GetObject(dr))
                            End While
                        End Using
                    End With
                End Using
            End Using
            ' Re-locks the list so callers cannot add or remove items.
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

End Namespace
