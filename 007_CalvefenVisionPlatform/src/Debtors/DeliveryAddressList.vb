' Editable list of one customer's delivery addresses, held and saved as a child of the customer. A
' new list starts with one primary address from Child_Create. Each AddNew passes the current
' Count, so only an address added to an empty list starts primary. Fetch loads every row for the
' customer with the fixed address type id.
Imports Calvefen.Vision.Platform.Validation
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Debtors
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Debtors
 <Serializable()> _
Public Class DeliveryAddressList
    Inherits CalvefenBusinessListBase(Of DeliveryAddressList, DeliveryAddress)


#Region " Constructors "
    Public Sub New()
    End Sub
#End Region

    ''' <summary>
    ''' Count is read before Add, so with 2 items the new address gets 2 and is not primary; with 0
    ''' it becomes primary.
    ''' </summary>
    Protected Overrides Function AddNewCore() As Object
        Dim da As DeliveryAddress = DeliveryAddress.NewObject(Me.Count)
        Me.Add(da)
        Return da
    End Function

#Region " Data Access "

    Friend Shared Function GetList(ByVal CustomerId As Integer) As DeliveryAddressList
        Return DataPortal.FetchChild(Of DeliveryAddressList)(CustomerId)
    End Function

    Friend Shared Function NewList() As DeliveryAddressList
        Return DataPortal.CreateChild(Of DeliveryAddressList)()
    End Function


    ''' <summary>
    ''' Adds one address before the base call, so a newly created list already holds a primary
    ''' address.
    ''' </summary>
    Protected Overrides Sub Child_Create()
        AddNewCore()
        MyBase.Child_Create()
    End Sub

    Private Overloads Sub Child_Fetch(ByVal CustomerId As Integer)
        Using cm = Data.ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlCommand = cm.Connection.CreateCommand
                cmd.CommandType = CommandType.Text
                ' Same filter as DeliveryAddressDetailInfoList but without the OR branch on a
                ' single address id.
                cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @CustomerId AND {2} = @AddressTypeId", "[dr].[Address]", "CustomerId", "AddressTypeId")
                cmd.Parameters.AddWithValue("CustomerId", CustomerId)
                cmd.Parameters.AddWithValue("AddressTypeId", 3)

                Using reader As New Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                    While reader.Read
                        Dim repaddr As DeliveryAddress = DeliveryAddress.GetObject(reader)
                        Me.Add(repaddr)
                    End While
                End Using
            End Using
        End Using
    End Sub

#End Region

End Class
End Namespace
