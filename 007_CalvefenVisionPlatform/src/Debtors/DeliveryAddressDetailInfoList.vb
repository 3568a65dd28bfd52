' Read-only list of delivery address details for one customer. Child_Fetch fills it in a single
' query, and DefaultAddress searches it for the primary entry. Code in the assembly obtains it
' through GetList, which runs the fetch as a data portal child.
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Debtors
Imports Csla
Imports System.Data.SqlClient

Namespace Debtors
 <Serializable()> _
Public NotInheritable Class DeliveryAddressDetailInfoList
    Inherits CalvefenReadOnlyListBase(Of DeliveryAddressDetailInfoList, DeliveryAddressDetailInfo)


#Region " Constructors "
    Public Sub New()
    End Sub
#End Region

    ''' <summary>
    ''' Rows match either the customer with the fixed address type id or the single address with
    ''' DeliveryAddressId. So the extra address is included even when its customer or type differs.
    ''' </summary>
    Friend Shared Function GetList(ByVal CustomerId As Integer, DeliveryAddressId As Integer) As DeliveryAddressDetailInfoList
        Return DataPortal.FetchChild(Of DeliveryAddressDetailInfoList)(CustomerId, DeliveryAddressId)
    End Function

    Friend Shared Function GetList(ByVal CustomerId As Integer) As DeliveryAddressDetailInfoList
        Return GetList(CustomerId, 0)
    End Function

#Region " Business Methods "

    ''' <summary>
    ''' Returns the first primary item in list order, or Nothing when the list is empty or has no
    ''' primary.
    ''' </summary>
    Public ReadOnly Property DefaultAddress As DeliveryAddressDetailInfo
        Get
            For Each da As DeliveryAddressDetailInfo In Me
                If da.PrimaryAddress Then
                    Return da
                End If
            Next
            Return Nothing
        End Get
    End Property

#End Region


#Region " Data Access "
    Private Overloads Sub Child_Fetch(ByVal CustomerId As Integer, DeliveryAddressId As Integer)
        ' Outside this method the list is read-only, so it is opened for Add with list-changed
        ' events muted while rows load, and both are restored afterwards.
        IsReadOnly = False
        RaiseListChangedEvents = False

        Using connmanger = Data.ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlCommand = connmanger.Connection.CreateCommand
                cmd.CommandType = CommandType.Text
                ' Table and column names are fixed literals formatted into the text; only the
                ' values go in as parameters.
                cmd.CommandText = String.Format("SELECT * FROM {0} WHERE ({1} = @CustomerId AND {2} = @AddressTypeId) OR ({3} = @AddressId)", {"[dr].[Address]", "CustomerId", "AddressTypeId", "AddressId"})
                cmd.Parameters.AddWithValue("@CustomerId", CustomerId)
                cmd.Parameters.AddWithValue("@AddressTypeId", 3)
                cmd.Parameters.AddWithValue("@AddressId", DeliveryAddressId)

                Using reader As New Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                    While reader.Read
                        Dim del As DeliveryAddressDetailInfo = DeliveryAddressDetailInfo.GetObject(reader)
                        Me.Add(del)
                    End While
                End Using
            End Using
        End Using

        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub
#End Region

End Class
End Namespace
