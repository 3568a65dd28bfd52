Imports Csla
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Linq

Namespace Core.Tracking

    ''' <summary>
    ''' Defines a list class of <see cref="LotSerialNumberInfo"/> 
    ''' objects
    ''' </summary>
    <Serializable()>
    Public Class LotSerialNumberInfoList
        Inherits CalvefenBusinessListBase(Of LotSerialNumberInfoList, LotSerialNumberInfo)

#Region " Authorization Rules "

#End Region

#Region " Factory Methods "

        Private Sub New()
            ' require use of factory methods
        End Sub

        Friend Shared Function GetList(ByVal productId As Integer, ByVal locationId As Integer, ByVal serialNumber As String, ByVal quantity As Integer) As LotSerialNumberInfoList

            Return DataPortal.FetchChild(Of LotSerialNumberInfoList)(productId, locationId, serialNumber, quantity)

        End Function

        Friend Shared Function GetList(ByVal parent As LotNumberInfo) As LotSerialNumberInfoList

            Return DataPortal.FetchChild(Of LotSerialNumberInfoList)(parent)

        End Function

#End Region ' Factory Methods

#Region " Data Access "

        ''' <summary>
        ''' Loads every serial number stored under the parent lot, in the order the reader returns
        ''' them. No matching rows leaves the list empty. List change events are suppressed so
        ''' adding rows one by one raises no notification per row.
        ''' </summary>
        Private Sub Child_Fetch(ByVal parent As LotNumberInfo)
            ' raise no list change events while updating list
            Me.RaiseListChangedEvents = False
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = ctx.Connection.CreateCommand
                    ' define the expected command type
                    cmd.CommandType = CommandType.Text
                    ' Every column of the row is selected, since the row loader reads more than
                    ' the lot's columns; LotNumberId is filtered on. The lot id goes in as a
                    ' parameter, not as text in the query.
                    cmd.CommandText = String.Format("SELECT * FROM {1} WHERE {0} = @LotNumberId",
                                "LotNumberId",
                                "[ic].[SerialNumber]"
                    )
                    cmd.Parameters.AddWithValue("@LotNumberId", parent.Id)
                    Using edr As New Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                        While edr.Read
                            Me.Add(LotSerialNumberInfo.GetObject(edr))
                        End While
                    End Using
                End Using
            End Using
            ' raise list change events back on
            Me.RaiseListChangedEvents = True
        End Sub

        ''' <summary>
        ''' Adds quantity new, unsaved entries that share the same product, location and serial
        ''' number, each with its own Id. A quantity of 3 gives three entries; 0 or less adds none.
        ''' </summary>
        Private Sub Child_Fetch(ByVal productId As Integer, ByVal locationId As Integer, ByVal serialNumber As String, ByVal quantity As Integer)
            Me.RaiseListChangedEvents = False
            For i As Integer = 1 To quantity
                Me.Add(LotSerialNumberInfo.GetObject(productId, locationId, serialNumber))
            Next
            Me.RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

End Namespace
