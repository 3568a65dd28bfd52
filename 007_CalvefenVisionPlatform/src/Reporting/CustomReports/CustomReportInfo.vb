' Describes each custom report as a read-only entry with a name, group, tooltip and permission
' checks, and builds the list of all of them. CustomReportInfoList.DataPortal_Fetch adds one
' synthetic maintenance entry first. It then adds one entry per row of the custom report table,
' each filled by CustomReportInfo.Child_Fetch from the shared reader. Entries are created only
' through the Friend factories GetObject and GetMaintenanceObject, which hand off to the data
' portal's two child fetch overloads.
Option Strict On

Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Common
Imports Csla
Imports Csla.Core
Imports Csla.Data
Imports Csla.Validation

Namespace Reporting.CustomReports

    <Serializable()> _
    Public Class CustomReportInfo
        Inherits CalvefenReadOnlyBase(Of CustomReportInfo)

        Private _Id As Integer
        Private _reportName As String
        Private _reportGroup As String
        Private _tooltipText As String
        Private _isMaintenanceItem As Boolean

#Region "Properties"

        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return _Id
            End Get
        End Property

        Public ReadOnly Property ReportName() As String
            Get
                Return _reportName
            End Get
        End Property

        Public ReadOnly Property ReportGroup() As String
            Get
                Return _reportGroup
            End Get
        End Property

        Public ReadOnly Property TooltipText() As String
            Get
                Return _tooltipText
            End Get
        End Property

        Public ReadOnly Property CanAdd() As Boolean
            Get
                Return CustomReport.CanAdd()
            End Get
        End Property

        Public ReadOnly Property CanEdit() As Boolean
            Get
                ' Both rights must hold: the per-object right on the key made of the type's full
                ' name, a dot and the Id (ending in ".12" for Id 12), and the class-wide
                ' CustomReport.CanEdit. The maintenance entry is checked under Id 0.
                Return (Principal.CurrentPrincipal.CanEditObject(String.Format("{0}.{1}", GetType(CustomReportInfo).FullName, Id)) AndAlso CustomReport.CanEdit)
            End Get
        End Property

        Public ReadOnly Property CanDelete() As Boolean
            Get
                ' Uses the same key scheme as CanEdit, combined with the class-wide delete right.
                Return (Principal.CurrentPrincipal.CanDeleteObject(String.Format("{0}.{1}", GetType(CustomReportInfo).FullName, Id)) AndAlso CustomReport.CanDelete)
            End Get
        End Property

        Public ReadOnly Property CanAccess() As Boolean
            Get
                ' Uses the same key scheme as CanEdit, combined with the class-wide access right.
                Return (Calvefen.Vision.Platform.Security.Principal.CurrentPrincipal.CanAccessObject(String.Format("{0}.{1}", GetType(CustomReportInfo).FullName, Me.Id)) AndAlso CustomReport.CanAccess)
            End Get
        End Property

        Public ReadOnly Property IsMaintenanceItem() As Boolean
            Get
                Return _isMaintenanceItem
            End Get
        End Property

#End Region

#Region "Constructors"

        Private Sub New()
        End Sub

#End Region

#Region "Data Access"

        ''' <summary>
        ''' Reads the entry from the reader's current row; the caller owns the reader and advances
        ''' it.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As CustomReportInfo

            Return DataPortal.FetchChild(Of CustomReportInfo)(edr)

        End Function

        ''' <summary>
        ''' Returns the pseudo entry listed ahead of the real reports, built by the parameterless
        ''' Child_Fetch.
        ''' </summary>
        Friend Shared Function GetMaintenanceObject() As CustomReportInfo

            Return DataPortal.FetchChild(Of CustomReportInfo)()

        End Function

        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            With edr
                _Id = .GetInteger("CustomReportId")
                _reportName = .GetString("ReportName")
                _reportGroup = .GetString("ReportGroup")
                _tooltipText = .GetString("ToolTipText")
                ' Rows from the table are never maintenance items; only the parameterless fetch
                ' sets this True.
                _isMaintenanceItem = False
            End With

        End Sub

        Private Sub Child_Fetch()

            ' Id 0 and IsMaintenanceItem True mark this entry, while stored reports take their Id
            ' from the CustomReportId column.
            _Id = 0
            _reportName = "Add Custom Report"
            _reportGroup = "Maintenance"
            _tooltipText = "Add Custom Report"
            _isMaintenanceItem = True

        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Represents a list of custom report information 
    ''' </summary>
    <Serializable()> _
    Public Class CustomReportInfoList
        Inherits CalvefenReadOnlyListBase(Of CustomReportInfoList, CustomReportInfo)

#Region "Constructors"

        Private Sub New()
        End Sub

#End Region

#Region "Data Access"

        ''' <summary>
        ''' The list is opened for writing and change notifications are suppressed while it fills,
        ''' then both are restored at the end. With an empty table the result holds only the
        ''' maintenance entry, at index 0.
        ''' </summary>
        Private Sub DataPortal_Fetch()

            ' turn off any listchanged events
            MyBase.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            ' add the maintenance item first

            Me.Add(CustomReportInfo.GetMaintenanceObject())

            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    ' The query text is fixed, so these four column names must match the ones
                    ' Child_Fetch reads.
                    cmd.CommandText = String.Format("SELECT {0},{1},{2},{3} FROM {4}", _
                                                    "CustomReportId", _
                                                    "ReportName", _
                                                    "ReportGroup", _
                                                    "ToolTipText", _
                                                    "[rpt].[CustomReport]")

                    Using edr = New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While edr.Read
                            ' Each row becomes one entry, in whatever order the reader returns
                            ' them, since the query has no ORDER BY.
                            Me.Add(CustomReportInfo.GetObject(edr))
                        End While
                    End Using

                End Using

            End Using

            ' restore the listchanged event
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True

        End Sub

#End Region

    End Class

End Namespace
