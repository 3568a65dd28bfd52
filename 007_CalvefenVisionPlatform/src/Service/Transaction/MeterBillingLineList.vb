' Holds the lines of a meter billing and fills them in one of two ways. CalculateList runs the
' database calculation for a cut-off date and turns each returned row into a new MeterBillingLine.
' GetList loads lines that were already saved, reading from a data reader the caller has opened.
' Both paths go through the data portal's child methods, and both suppress list-changed events
' while rows are added. CheckRules lets the owning billing revalidate every line in one call.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Service
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Data.SqlClient

Namespace Service.Transaction

    ''' <summary>
    ''' Represents a list of MeterBillingLine objects
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable()>
    Public NotInheritable Class MeterBillingLineList
        Inherits CalvefenBusinessListBase(Of MeterBillingLineList, MeterBillingLine)

        ''' <summary>
        ''' Returns the owning MeterBilling, or Nothing when the list has no parent or its parent is
        ''' of another type.
        ''' </summary>
        Public ReadOnly Property RootParent As MeterBilling
            Get
                Return TryCast(Parent, MeterBilling)
            End Get
        End Property

        Friend Sub CheckRules()
            ' ToList copies the items into a List so that ForEach can be used; the lines
            ' revalidate themselves one after another, in list order.
            Me.ToList.ForEach(Sub(obj) obj.CheckRules())
        End Sub


#Region " Factory Methods "

        Private Sub New()
            ' Prevent direct creation
        End Sub

        ''' <summary>
        ''' Provides a new meterBillingLineList object.
        ''' </summary>
        ''' <returns>A reference to the created <see cref="MeterBillingLineList"></see> collection.</returns>
        ''' <remarks></remarks>
        Friend Shared Function NewList() As MeterBillingLineList
            ' Creates an empty list with no rows and no database call.
            Return DataPortal.CreateChild(Of MeterBillingLineList)()
        End Function


        Friend Shared Function GetList(ByVal edr As ExtendedSafeDataReader) As MeterBillingLineList
            Return DataPortal.FetchChild(Of MeterBillingLineList)(edr)
        End Function

        ''' <summary>
        ''' Creates a new, unsaved list whose lines come from the calculation in Child_Create rather
        ''' than from stored lines.
        ''' </summary>
        Friend Shared Function CalculateList(MeterBillingTo As Date) As MeterBillingLineList
            Return DataPortal.CreateChild(Of MeterBillingLineList)(MeterBillingTo)
        End Function

#End Region

#Region " Data Access "

#Region " Calculate "

        ''' <summary>
        ''' Runs the calculation procedure for the given cut-off date and adds one new line per
        ''' returned row. Events are switched off for the loop so that adding rows raises no
        ''' ListChanged event per row.
        ''' </summary>
        Private Sub Child_Create(MeterBillingTo As Date)
            RaiseListChangedEvents = False
            ' Add the logic to populate a new list.
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = ctx.Connection.CreateCommand
                    With cmd
                        ' The calculation runs under the report command timeout instead of the
                        ' command's default timeout.
                        .CommandTimeout = Database.DefaultReportCommandTimeOut
                        .CommandType = System.Data.CommandType.StoredProcedure
                        .CommandText = "[sv].[calculateMeterBilling]"
                        .Parameters.AddWithValue("@MeterBillingTo", MeterBillingTo)
                        Using edr As New Core.Data.ExtendedSafeDataReader(.ExecuteReader)
                            While edr.Read
                                Me.Add(MeterBillingLine.NewObject(edr))
                            End While
                        End Using
                    End With
                End Using
            End Using
            RaiseListChangedEvents = True
            ' The base creation logic runs only after all calculated lines have been added.
            MyBase.Child_Create()
        End Sub

#End Region


#Region " Fetch "


        ''' <summary>
        ''' Reads the rows that remain in the caller's reader until it is exhausted. The reader is
        ''' neither opened nor closed here, so the caller must have it positioned on the line result
        ''' set.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            ' Raise list changed events off
            RaiseListChangedEvents = False

            While edr.Read
                Me.Add(MeterBillingLine.GetObject(edr))
            End While

            ' Raise list changed events back on
            RaiseListChangedEvents = True

        End Sub

#End Region

#End Region

    End Class

End Namespace
