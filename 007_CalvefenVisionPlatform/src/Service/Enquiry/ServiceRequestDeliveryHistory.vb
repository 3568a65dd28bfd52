' Builds a read-only list of delivery lines for one service request within a date range, and
' exposes it lazily through a history object. The list is filled from one stored procedure that
' returns four result sets in a fixed order: purchase deliveries, purchase returns, sales
' deliveries and sales returns. Each row is tagged with the TransactionType that matches its
' result set. The history object fetches the list on the first read of LineList, using its own Id,
' StartDate and EndDate. InvalidateData clears the cached list so that the next read fetches it
' again.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Service.Enquiry


<Serializable()> _
Public NotInheritable Class ServiceRequestDeliveryLineInfoList
    Inherits CalvefenReadOnlyListBase(Of ServiceRequestDeliveryLineInfoList, ServiceRequestDeliveryLineInfo)

#Region " Business Methods "

    Private Sub New()
        MyBase.New()
    End Sub

#End Region

#Region " Factory Methods "

    Friend Shared Function GetList(serviceRequestId As Integer, startDate As Date, endDate As Date) As ServiceRequestDeliveryLineInfoList

        ' DataPortal.Fetch routes this criteria object to DataPortal_Fetch below, which fills the
        ' new list.
        Return DataPortal.Fetch(Of ServiceRequestDeliveryLineInfoList)(New ServiceRequestTransactionViewCriteria(serviceRequestId, startDate, endDate))

    End Function

#End Region

#Region " Data Access Methods "

    Private Overloads Sub DataPortal_Fetch(criteria As ServiceRequestTransactionViewCriteria)

        ' The list is opened for writing and change notifications are muted so the Add calls can
        ' run during loading. Both settings are restored once every result set has been read.
        Me.IsReadOnly = False
        Me.RaiseListChangedEvents = False
        Using cnn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = cnn.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[sv].[getServiceRequestDeliveryLines]"
                cmd.Parameters.AddWithValue("@ServiceRequestId", criteria.ServiceRequest)
                cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)
                Using reader As New ExtendedSafeDataReader(cmd.ExecuteReader)

                    ' Process Deliveries
                    While reader.Read
                        ' The transaction type comes only from the position of the result set. If
                        ' the procedure changed the order of its result sets, rows would be
                        ' mislabelled without any error.
                        Me.Add(ServiceRequestDeliveryLineInfo.GetObject(reader, TransactionType.PurchaseDelivery))
                    End While

                    ' Process Returns
                    reader.NextResult()
                    While reader.Read
                        Me.Add(ServiceRequestDeliveryLineInfo.GetObject(reader, TransactionType.PurchaseReturn))
                    End While

                    ' Process Issues
                    reader.NextResult()
                    While reader.Read
                        Me.Add(ServiceRequestDeliveryLineInfo.GetObject(reader, TransactionType.SalesDelivery))
                    End While

                    ' Process Credits
                    reader.NextResult()
                    While reader.Read
                        Me.Add(ServiceRequestDeliveryLineInfo.GetObject(reader, TransactionType.SalesReturn))
                    End While
                End Using
            End Using
        End Using
        ' Read-only is restored so callers cannot change the loaded lines.
        Me.IsReadOnly = True
        Me.RaiseListChangedEvents = True

    End Sub

#End Region

End Class

<Serializable()>
Public NotInheritable Class ServiceRequestDeliveryHistory
    Inherits ServiceRequestTransactionHistory(Of ServiceRequestDeliveryHistory)
    Implements Calvefen.Vision.Platform.Enquiry.IInvalidateViewData

#Region " Properties "

    Private Shared ReadOnly _LineListProperty As PropertyInfo(Of ServiceRequestDeliveryLineInfoList) = RegisterProperty(Of ServiceRequestDeliveryLineInfoList)(Function(c) c.LineList)
    ''' <summary> Gets the line list. </summary>
    ''' <value> A read-only collection of lines items. </value>
    Public ReadOnly Property LineList As ServiceRequestDeliveryLineInfoList
        Get
            ' Nothing means the list has never been fetched or has been cleared by InvalidateData.
            ' If Id, StartDate or EndDate change later, the cached list keeps the old range until
            ' it is invalidated.
            If ReadProperty(_LineListProperty) Is Nothing Then
                LoadProperty(_LineListProperty, ServiceRequestDeliveryLineInfoList.GetList(Id, StartDate, EndDate))
            End If
            Return GetProperty(_LineListProperty)
        End Get
    End Property

#End Region

#Region " Overloads "

    Public Overrides Sub InvalidateData() Implements Calvefen.Vision.Platform.Enquiry.IInvalidateViewData.InvalidateData

        ' Clearing the field rather than fetching again defers the database call until LineList is
        ' next read.
        LoadProperty(_LineListProperty, Nothing)

    End Sub

#End Region

End Class

End Namespace
