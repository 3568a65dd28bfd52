' Builds a read-only list of per-location stock rows for one product by running a stored procedure
' and turning each result row into a ProductLocationInfo. Each GetList overload builds a different
' criteria type, and the data portal sends it to the DataPortal_Fetch overload with that parameter
' type. The Boolean overload can switch to the structured-product procedure. Each fetch unlocks
' the list and turns off change notifications while it adds rows, then turns both back on.
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Data
Imports Csla.Server
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Inventory.Enquiry
#Region " ProductLocationInfoList "
<Serializable()>
Public Class ProductLocationInfoList
    Inherits CalvefenReadOnlyListBase(Of ProductLocationInfoList, ProductLocationInfo)

    Private Sub New()
    End Sub

    Friend Shared Function GetList(ParentId As Integer) As ProductLocationInfoList
        ' Always queries getProductLocations. This gives the same result as the two-argument
        ' overload with StructuredProduct set to False.
        Return DataPortal.Fetch(Of ProductLocationInfoList)(New SingleCriteria(Of ProductLocationInfoList, Integer)(ParentId))
    End Function

    Friend Shared Function GetList(ParentId As Integer, StructuredProduct As Boolean) As ProductLocationInfoList
        Return DataPortal.Fetch(Of ProductLocationInfoList)(New ProductCriteria(ParentId, StructuredProduct))
    End Function

    Private Overloads Sub DataPortal_Fetch(criteria As SingleCriteria(Of ProductLocationInfoList, Integer))
        ' The list must be writable for Add to work. Turning events off stops one change
        ' notification from being raised for each row added.
        Me.IsReadOnly = False
        Me.RaiseListChangedEvents = False
        Using ctx = ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
            Using cmd = ctx.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[ic].[getProductLocations]"
                cmd.Parameters.AddWithValue("@ProductId", criteria.Value)
                Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                    ' Each Read moves to the next row. GetObject then consumes that row, so a
                    ' result set with no rows leaves the list empty.
                    Do While edr.Read
                        Add(ProductLocationInfo.GetObject(edr))
                    Loop
                End Using
            End Using
        End Using
        ' Relocks the list and turns events back on, so callers get a list they cannot change.
        Me.IsReadOnly = True
        Me.RaiseListChangedEvents = True
    End Sub

    Private Overloads Sub DataPortal_Fetch(criteria As ProductCriteria)
        Me.IsReadOnly = False
        Me.RaiseListChangedEvents = False
        Using ctx = ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
            Using cmd = ctx.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                ' Chooses both the procedure and its parameter name and passes the same id to
                ' either. Both result sets must supply the columns that
                ' ProductLocationInfo.Child_Fetch reads.
                If criteria.StructuredProduct Then
                    cmd.CommandText = "[ic].[getStructuredProductLocations]"
                    cmd.Parameters.AddWithValue("@StructuredProductId", criteria.AccountId)
                Else
                    cmd.CommandText = "[ic].[getProductLocations]"
                    cmd.Parameters.AddWithValue("@ProductId", criteria.AccountId)
                End If

                Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                    Do While edr.Read
                        Add(ProductLocationInfo.GetObject(edr))
                    Loop
                End Using
            End Using
        End Using
        Me.IsReadOnly = True
        Me.RaiseListChangedEvents = True
    End Sub

#Region "  Criteria  "

    ''' <summary>
    ''' Carries the id and the structured flag through the data portal, so it must be serializable.
    ''' Despite its name, AccountId holds the product or structured-product id.
    ''' </summary>
    <Serializable()>
    Private Class ProductCriteria
        Inherits CriteriaBase

        Public Sub New(accountId As Integer, Optional StructuredProduct As Boolean = False)
            _accountId = accountId
            _StructuredProduct = StructuredProduct
        End Sub

        Private _accountId As Integer
        Private _StructuredProduct As Boolean

        Public ReadOnly Property AccountId() As Integer
            Get
                Return _accountId
            End Get
        End Property

        Public ReadOnly Property StructuredProduct As Boolean
            Get
                Return _StructuredProduct
            End Get
        End Property
    End Class

#End Region

End Class
#End Region
End Namespace
