' Loads a read-only list of product summaries through the CSLA data portal from the
' `[ic].[getProductInfo]` stored procedure. The procedure returns two result sets. The first sets
' up custom field definitions for `Product` and, when access allows, fills `ExtendedProperties`.
' The second supplies one `ProductInfo` per row. A cache repository is built in the constructor
' and exposed through `CacheProperities`.
Imports Csla
Imports Csla.Core
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Inventory

    <Serializable()> _
    Public NotInheritable Class ProductInfoList
        Inherits CalvefenReadOnlyListBase(Of ProductInfoList, ProductInfo)
        Implements Common.Enquiry.IExtendedPropertyInfoList

#Region "Properties"
        ''' <summary>
        ''' Stays Nothing unless the access check in the fetch passes, so callers of
        ''' `ExtendedProperties` must allow for Nothing.
        ''' </summary>
        Private _ExtendedProperties As Common.Enquiry.ICustomFields

        Public ReadOnly Property ExtendedProperties As Common.Enquiry.ICustomFields Implements Common.Enquiry.IExtendedPropertyInfoList.ExtendedProperties
            Get
                Return Me._ExtendedProperties
            End Get
        End Property

        Private _CacheProperties As Platform.Core.Cache.CacheRepository
        Friend Overrides ReadOnly Property CacheProperities As Core.Cache.CacheRepository
            Get
                Return _CacheProperties
            End Get
        End Property
#End Region

#Region " Factory Methods "

        Private Sub New()
            ' Built in the constructor so `CacheProperities` never returns Nothing, even before a
            ' fetch.
            Me._CacheProperties = New Core.Cache.CacheRepository("Product", New List(Of String) From {"ProductGroup", "SortCode"})
        End Sub

        Private Sub DataPortal_Fetch()
            ' Passes a null date, so no `@LastRetrievalDate` parameter is sent and the procedure
            ' runs without a date filter.
            Me.DataPortal_Fetch(New SingleCriteria(Of ProductInfoList, Date?)(Nothing))
        End Sub

        Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of ProductInfoList, Date?))

            ' The list is unlocked and change events are suppressed while rows are added; both are
            ' restored once reading finishes.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd = cm.Connection.CreateCommand

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[ic].[getProductInfo]"
                    cmd.CommandTimeout = Database.DefaultExtendedCommandTimeOut

                    ' The parameter is added only when a date is supplied.
                    If criteria.Value.HasValue Then
                        cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)

                        ' Reads the first result set before `NextResult` moves on to the product
                        ' rows.
                        Common.Enquiry.CustomFields(Of ProductInfo).InitFields(GetType(Product).Name, dr)

                        If CalvefenReadOnlyListBase(Of Inventory.Enquiry.ExtendedPropertyInfoList, Common.Enquiry.ExtendedPropertyInfo).CanAccess() = True Then

                            Me._ExtendedProperties = DataPortal.FetchChild(Of Common.Enquiry.CustomFields(Of ProductInfo))()

                        End If

                        'extract the base data
                        dr.NextResult()

                        ' Each row of the second result set becomes one `ProductInfo`, in the
                        ' order the procedure returns them.
                        While dr.Read
                            Me.Add(ProductInfo.GetObject(dr))
                        End While


                    End Using

                End Using

            End Using

            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True

        End Sub

#End Region 'Factory Methods
    End Class



End Namespace
