' Holds the editable CustomerContract children of a Customer and handles their loading and saving.
' GetList either creates an empty list or fetches the customer's rows ordered by start date and
' then end date. New rows added through data binding come from CustomerContract.GetObject, so they
' carry that class's default dates. On save, Child_Update passes the parent Customer's Id down, so
' each child's insert or update receives it as parentId.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Debtors
    <Serializable()>
    Public NotInheritable Class CustomerContractList
        Inherits CalvefenBusinessListBase(Of CustomerContractList, CustomerContract)

#Region " Properties & Methods "

        Friend ReadOnly Property RootParent() As Customer
            Get
                ' Returns Nothing when the parent is absent or is not a Customer.
                Return TryCast(Parent, Customer)
            End Get
        End Property

        ''' <summary>
        ''' Called by data binding for a new row, so the item is created with defaults and added to
        ''' the list before it is returned.
        ''' </summary>
        Protected Overrides Function AddNewCore() As Object
            Dim item = CustomerContract.GetObject()
            Add(item)
            Return item
        End Function

#End Region
#Region " Constructor & Factory Methods "

        Private Sub New()
            ''prevent direct creation
        End Sub

        Friend Shared Function GetList(CustomerId As Integer) As CustomerContractList
            ' An id below 1, such as 0 for an unsaved customer, yields an empty list with no
            ' query.
            If CustomerId < 1 Then
                Return DataPortal.CreateChild(Of CustomerContractList)()
            Else
                Return DataPortal.FetchChild(Of CustomerContractList)(CustomerId)
            End If
        End Function

        Friend Shared Function NewList() As CustomerContractList
            Return DataPortal.CreateChild(Of CustomerContractList)()
        End Function

#End Region
#Region " Data Access Methods "

        Private Sub Child_Create()
            MyBase.Child_Create()
        End Sub

        Private Sub Child_Fetch(CustomerId As Integer)
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT * " & vbCrLf &
                                                    "                              FROM {0} " & vbCrLf &
                                                    "                              WHERE {1} = @Id " & vbCrLf &
                                                    "                              ORDER BY {2} ASC, " & vbCrLf &
                                                    "                                       {3} ASC",
                                  "[dr].[CustomerContract]",
                                  "CustomerId",
                                  "StartDate",
                                  "EndDate")

                    cmd.Parameters.AddWithValue("@Id", CustomerId)
                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While edr.Read
                            Add(CustomerContract.GetObject(edr))
                        End While
                    End Using
                End Using
            End Using

        End Sub

        ''' <summary>
        ''' Expects parameters(0) to be the owning Customer, because DirectCast throws for any other
        ''' type. Its Id is then passed to each child's Child_Insert or Child_Update as parentId.
        ''' </summary>
        Protected Overrides Sub Child_Update(ParamArray parameters() As Object)
            MyBase.Child_Update(DirectCast(parameters(0), Customer).Id)
        End Sub

#End Region
    End Class
End Namespace
