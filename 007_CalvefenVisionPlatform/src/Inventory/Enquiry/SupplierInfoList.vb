' Loads the suppliers recorded for a product as a read-only child list by querying the
' ProductSupplierExpanded view on the company platform connection. The two GetList overloads pass
' different argument types through the data portal, which picks the Child_Fetch with the matching
' parameter. A plain integer always filters on ProductId, while the criteria object filters on
' StructuredProductId or ProductId depending on its flag. Each row becomes a SupplierInfo in
' reader order.
Imports System.Linq
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Inventory.Enquiry

    <Serializable()> _
    Public Class SupplierInfoList
        Inherits CalvefenReadOnlyListBase(Of SupplierInfoList, SupplierInfo)

#Region " Factory Methods "

        Private Sub New()
            ' require use of factory methods
        End Sub

        ''' <summary>
        ''' Routes to the Integer Child_Fetch, matching the id against ProductId only.
        ''' </summary>
        Friend Shared Function GetList(ByVal productId As Integer) As SupplierInfoList
            Return DataPortal.FetchChild(Of SupplierInfoList)(productId)
        End Function

        ''' <summary>
        ''' With StructuredProduct True the id is matched against StructuredProductId instead of
        ''' ProductId.
        ''' </summary>
        Friend Shared Function GetList(ParentId As Integer, StructuredProduct As Boolean) As SupplierInfoList
            Dim criteria = New ProductCriteria(ParentId, StructuredProduct)
            Return DataPortal.FetchChild(Of SupplierInfoList)(criteria)
        End Function

#End Region

#Region " Data Access & Factory Hooks "

        Private Sub Child_Fetch(ByVal productId As Integer)
            IsReadOnly = False
            ' The list is unlocked and change events muted while rows are added, then both are
            ' restored once the connection is closed.
            RaiseListChangedEvents = False

            Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    With cmd
                        .CommandType = CommandType.Text
                        ' The view and column names are fixed strings formatted into the SQL; only
                        ' the id is sent as a parameter.
                        .CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @ProductId", _
                                                     "[ic].[ProductSupplierExpanded]", "ProductId")

                        .Parameters.AddWithValue("@ProductId", productId)
                    End With

                    ' Reads every returned row; no rows gives an empty list.
                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While dr.Read()
                            Add(SupplierInfo.GetObject(dr))
                        End While
                    End Using
                End Using
            End Using

            IsReadOnly = True
            RaiseListChangedEvents = True

        End Sub

        Private Sub Child_Fetch(ByVal criteria As ProductCriteria)
            IsReadOnly = False
            RaiseListChangedEvents = False


            Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    With cmd
                        .CommandType = CommandType.Text
                        ' AccountId carries either a structured-product id or a product id, and
                        ' the flag decides which column it is compared with. For example, id 42
                        ' with the flag set matches rows whose StructuredProductId is 42.
                        If criteria.StructuredProduct Then
                            .CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @StructuredProductId", "[ic].[ProductSupplierExpanded]", "StructuredProductId")
                            .Parameters.AddWithValue("@StructuredProductId", criteria.AccountId)
                        Else
                            .CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @ProductId", "[ic].[ProductSupplierExpanded]", "ProductId")
                            .Parameters.AddWithValue("@ProductId", criteria.AccountId)
                        End If

                    End With

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While dr.Read()
                            Add(SupplierInfo.GetObject(dr))
                        End While
                    End Using
                End Using
            End Using

            IsReadOnly = True
            RaiseListChangedEvents = True

        End Sub

#End Region

#Region "Criteria"

        ''' <summary>
        ''' Carries the id and flag into Child_Fetch; the flag defaults to False, which selects the
        ''' ProductId filter.
        ''' </summary>
        <Serializable()> _
      Private Class ProductCriteria
            Inherits CriteriaBase

            Private _accountId As Integer
            Private _StructuredProduct As Boolean

            Public ReadOnly Property AccountId() As Integer
                Get
                    Return _accountId
                End Get
            End Property

            Public ReadOnly Property StructuredProduct() As Boolean
                Get
                    Return _StructuredProduct
                End Get
            End Property

            Public Sub New(ByVal accountId As Integer, Optional StructuredProduct As Boolean = False)
                _accountId = accountId
                _StructuredProduct = StructuredProduct
            End Sub

        End Class

#End Region

    End Class

End Namespace
