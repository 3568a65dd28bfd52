' Reads rows of the [cm].[Schedule] table into a read-only list of read-only schedule items. The
' list's DataPortal_Fetch builds a four-column SELECT, adds a last-modified filter only when a
' date is supplied, opens a platform connection and walks the reader. For each row it calls
' ScheduleInfo.GetObject, which goes through the CSLA child data portal to Child_Fetch and copies
' that row's columns into the item. The column names in the SELECT and in Child_Fetch must match,
' because items read their fields by name from the current row.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core

Namespace Common
#Region " ScheduleInfo "
    <Serializable()>
    Public NotInheritable Class ScheduleInfo
        Inherits CalvefenReadOnlyBase(Of ScheduleInfo)

#Region " Business Methods "
        ''' <summary>
        ''' Property metadata is registered once per type (Shared), and values enter only through
        ''' LoadProperty in Child_Fetch, since every public property here is get-only.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        Public ReadOnly Property Code() As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
        Public ReadOnly Property Active() As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
        End Property

#End Region

#Region " Factory Methods "


        ''' <summary>
        ''' Kept private so instances are made only by the data portal, which creates them by
        ''' reflection.
        ''' </summary>
        Private Sub New()
            ' force use of factory methods
        End Sub

        ''' <summary>
        ''' The reader must already be on a row; FetchChild creates the item and passes dr to
        ''' Child_Fetch, so this call never advances the reader.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As Core.Data.ExtendedSafeDataReader) As ScheduleInfo

            Return DataPortal.FetchChild(Of ScheduleInfo)(dr)

        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' A column absent from the list's SELECT would make these by-name reads fail.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader)
            With edr
                LoadProperty(_IdProperty, .GetInteger("ScheduleId"))
                LoadProperty(_CodeProperty, .GetString("Code"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
            End With
        End Sub

#End Region

    End Class
#End Region
#Region " ScheduleInfoList "
    <Serializable()>
    Public NotInheritable Class ScheduleInfoList
        Inherits CalvefenReadOnlyListBase(Of ScheduleInfoList, ScheduleInfo)

#Region " Business Methods "

#End Region

#Region " Factory Methods "


        Private Sub New()
            ' force use of factory methods
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' With no criteria, a Nothing date is passed on, so HasValue is False, no WHERE clause is
        ''' added and every row in the table is returned.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch()
            DataPortal_Fetch(New SingleCriteria(Of ScheduleInfoList, Date?)(Nothing))
        End Sub

        Private Overloads Sub DataPortal_Fetch(criteria As SingleCriteria(Of ScheduleInfoList, Date?))
            ' The list is unlocked so Add can run, and change events are turned off so bound
            ' consumers are not notified once for each row.
            IsReadOnly = False
            RaiseListChangedEvents = False
            Dim sql = String.Format("SELECT {0},{1},{2},{3} FROM {4}",
                             "ScheduleId",
                             "Code",
                             "Description",
                             "IsActive",
                             "[cm].[Schedule]")

            Using mgr As Csla.Data.ConnectionManager(Of SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = mgr.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = sql

                    ' For example, with a date such as the last sync time, the text becomes "...
                    ' FROM [cm].[Schedule] WHERE LastModifiedOn >= @LastRetrievalDate", so only
                    ' rows changed on or after it are loaded. The date is sent as a parameter, not
                    ' pasted into the text.
                    If criteria.Value.HasValue Then
                        cmd.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate",
                                                         "LastModifiedOn")
                        cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If

                    Using dr As New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                        Do While dr.Read()
                            Me.Add(ScheduleInfo.GetObject(dr))
                        Loop
                    End Using
                End Using
            End Using

            ' The list is locked again and events are turned back on only after every row has been
            ' added.
            IsReadOnly = True
            RaiseListChangedEvents = True

        End Sub

#End Region

    End Class
#End Region
End Namespace
