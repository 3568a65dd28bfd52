' Holds the lines of a meter servicing record as a child list. The lines are either loaded from an
' existing reader or calculated fresh by a stored procedure up to a given date. Both load paths
' switch off list-change notifications while adding rows and switch them back on afterwards. The
' parent record is reached through RootParent, and CheckRules re-runs every line's rules.
Imports Calvefen.Vision.Platform.Core.Extensions
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core

Namespace Service.Transaction


    <Serializable()> _
    Public NotInheritable Class MeterServicingLineList

        Inherits Core.CalvefenBusinessListBase(Of MeterServicingLineList, MeterServicingLine)

        ''' <summary>
        ''' Gets the parent object
        ''' </summary>
        Public Shadows ReadOnly Property RootParent() As MeterServicing
            Get
                ' Returns Nothing when the parent is not a MeterServicing.
                Return TryCast(Me.Parent, MeterServicing)
            End Get
        End Property

        Friend Sub CheckRules()
            ' ToList copies the items first, so the loop runs over a snapshot of the current
            ' lines.
            Me.ToList.ForEach(Sub(obj As MeterServicingLine) obj.CheckRules())
        End Sub

#Region " Factory Methods "

        Private Sub New()
        End Sub

        Friend Shared Function NewList() As MeterServicingLineList
            Return Csla.DataPortal.CreateChild(Of MeterServicingLineList)()
        End Function

        Friend Shared Function GetList(ByVal edr As Core.Data.ExtendedSafeDataReader) As MeterServicingLineList
            Return Csla.DataPortal.FetchChild(Of MeterServicingLineList)(edr)
        End Function

        Friend Shared Function CalculateList(ByVal meterBillingTo As Date) As MeterServicingLineList
            ' The date is handed to the Child_Create overload that takes a date.
            Return Csla.DataPortal.CreateChild(Of MeterServicingLineList)(meterBillingTo)
        End Function

        Private Sub Child_Create(ByVal meterServicingTo As Date)

            ' Notifications stay off during the bulk add, so listeners aren't told about each row.
            Me.RaiseListChangedEvents = False
            Using connection = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using command = connection.Connection.CreateCommand
                    With command
                        ' Uses the report command timeout rather than the default one.
                        .CommandTimeout = Core.Data.Database.DefaultReportCommandTimeOut
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "[sv].[calculateMeterServicing]"
                        .Parameters.AddWithValue("@MeterServicingTo", meterServicingTo)
                        Using edr As New Core.Data.ExtendedSafeDataReader(.ExecuteReader)
                            While edr.Read
                                ' Calculated rows become new lines through NewObject, whereas
                                ' Child_Fetch loads existing lines through GetObject.
                                Me.Add(MeterServicingLine.NewObject(edr))
                            End While
                        End Using
                    End With
                End Using
            End Using
            Me.RaiseListChangedEvents = True
            ' Base creation runs only after all calculated rows have been added.
            MyBase.Child_Create()

        End Sub

        Private Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader)

            ' Each remaining reader row becomes one fetched line, with notifications suspended
            ' until the reader is exhausted.
            Me.RaiseListChangedEvents = False
            While edr.Read
                Me.Add(MeterServicingLine.GetObject(edr))
            End While
            Me.RaiseListChangedEvents = True

        End Sub

#End Region

    End Class

End Namespace
