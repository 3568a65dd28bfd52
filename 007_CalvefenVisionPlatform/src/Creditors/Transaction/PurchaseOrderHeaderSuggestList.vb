' Loads suggested purchase order headers and their lines for a PurchaseOrderSuggest parent from
' one stored procedure, turning consecutive result rows into headers. GetList goes through the
' CSLA data portal to Child_Fetch. Child_Fetch passes the parent's filters and settings as
' parameters, then opens a header whenever the supplier (or, per location, the location) changes
' between rows. CheckRules lets the parent run validation over every header and its line list.
' RootParent gives the headers a typed way back to that parent.
Imports Calvefen.Vision.Platform.Common
Imports Csla
Imports Calvefen.Vision.Platform.Validation
Imports Csla.Rules
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Extensions

Namespace Creditors.Transaction

    <Serializable()> _
    Public NotInheritable Class PurchaseOrderHeaderSuggestList
        Inherits Core.CalvefenBusinessListBase(Of PurchaseOrderHeaderSuggestList, PurchaseOrderHeaderSuggest)

#Region " Parent References "

        ''' <summary>
        ''' Returns Nothing when the list's parent is not a PurchaseOrderSuggest, because TryCast
        ''' does not throw.
        ''' </summary>
        Public ReadOnly Property RootParent() As PurchaseOrderSuggest
            Get
                Return TryCast(Parent, PurchaseOrderSuggest)
            End Get
        End Property

#End Region

#Region " Child Rules "

        ''' <summary>
        ''' Runs in list order over a ToList snapshot. Each header checks its own rules and then its
        ''' line list's rules, all with the same state.
        ''' </summary>
        Friend Sub CheckRules(ByVal state As ValidationRuleState)

            Me.ToList().ForEach(Sub(obj)
                                    obj.CheckRules(state)
                                    obj.SuggestedOrderLines.CheckRules(state)
                                End Sub)

        End Sub

#End Region

#Region " Factory Methods "

        Private Sub New()
            ' require use of factory method
        End Sub

        ''' <summary>
        ''' FetchChild routes these three arguments to Child_Fetch by matching its parameter list.
        ''' productsNotIncluded is only used when topUp is also True.
        ''' </summary>
        Friend Shared Function GetList(ByVal parent As PurchaseOrderSuggest, Optional ByVal topUp As Boolean = False, Optional ByVal productsNotIncluded As List(Of Integer) = Nothing) As PurchaseOrderHeaderSuggestList
            Return DataPortal.FetchChild(Of PurchaseOrderHeaderSuggestList)(parent, topUp, productsNotIncluded)
        End Function

#End Region

#Region " Data Access "

        Private Sub Child_Fetch(ByVal parent As PurchaseOrderSuggest, ByVal topUp As Boolean, ByVal productsNotIncluded As List(Of Integer))

            ' Suppresses list change notifications while headers are added in bulk. They are
            ' switched back on after the reader and connection are closed.
            Me.RaiseListChangedEvents = False

            Using mgr = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)

                Using cmd = mgr.Connection.CreateCommand

                    With cmd
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "[cr].[getPurchaseOrderSuggest]"

                        ' Uses the report timeout rather than the connection's default.
                        .CommandTimeout = Core.Data.Database.DefaultReportCommandTimeOut

                        .Parameters.AddTableParameter("@LocationId", parent.Locations)
                        .Parameters.AddTableParameter("@SupplierId", parent.Suppliers)
                        .Parameters.AddWithValue("@UserId", Security.Principal.CurrentPrincipal.UserId)
                        .Parameters.AddWithValue("@UseTransactionHistory", parent.UseTransactionHistory)
                        .Parameters.AddWithValue("@TransactionHistoryStartDate", parent.TransactionHistoryStartDate)
                        .Parameters.AddWithValue("@TransactionHistoryEndDate", parent.TransactionHistoryEndDate)
                        .Parameters.AddWithValue("@TransactionHistoryFrequencyInDays", parent.TransactionHistoryFrequencyInDays)
                        .Parameters.AddWithValue("@UseOrderEntry", parent.UseOrderEntry)
                        .Parameters.AddWithValue("@OrderEntryForwardDate", parent.OrderEntryForwardDate)
                        .Parameters.AddWithValue("@OneOrderPerLocation", parent.OneOrderPerLocation)
                        ' Sends True only for the Orders history type; every other history type
                        ' sends False.
                        .Parameters.AddWithValue("@UseSalesHistory", parent.HistoryType = PurchaseOrderSuggest.SalesHistoryType.Orders)

                        .Parameters.AddWithValue("@TransactionDate", parent.TransactionDate)
                        .Parameters.AddWithValue("@ShowAllSupplierProducts", parent.ShowAllSupplierProducts)

                        ' The exclusion table is sent only for a top-up fetch with a non-Nothing
                        ' list; otherwise the parameter is left off the command.
                        If topUp AndAlso productsNotIncluded IsNot Nothing Then
                            .Parameters.AddTableParameter("@ProductsNotIncludedId", productsNotIncluded)
                        End If

                        Using dr = New Core.Data.ExtendedSafeDataReader(.ExecuteReader)

                            ' Grouping state. Because current starts as Nothing, the first row
                            ' always opens a header whatever these start values are.
                            Dim supplierid = -1
                            Dim locationCode = ""
                            Dim current As PurchaseOrderHeaderSuggest = Nothing

                            While dr.Read

                                ' Opens a new header when the supplier changes, or when one order
                                ' per location is on and the location changes under the same
                                ' supplier. For rows (S1,A),(S1,B),(S2,A), this gives three
                                ' headers with one order per location and two without. Only
                                ' adjacent rows are grouped, so a supplier that comes back after
                                ' another supplier gets a second header.
                                If current Is Nothing OrElse _
                                    (supplierid <> dr.GetInteger("SupplierId") OrElse _
                                    (parent.OneOrderPerLocation AndAlso _
                                     supplierid = dr.GetInteger("SupplierId") AndAlso locationCode <> dr.GetString("LocationCode"))) Then

                                    current = PurchaseOrderHeaderSuggest.GetObject(dr, parent.OneOrderPerLocation)
                                    Me.Add(current)

                                    ' Takes the keys from the new header, so later rows are
                                    ' compared against the values the header itself holds.
                                    supplierid = current.SupplierId
                                    locationCode = current.LocationCode

                                End If

                                ' Every row, including the one that just opened a header, becomes
                                ' a line on the current header.
                                With current.SuggestedOrderLines

                                    .RaiseListChangedEvents = False
                                    .Add(PurchaseOrderLineSuggest.GetObject(dr))
                                    .RaiseListChangedEvents = True

                                End With

                            End While

                        End Using

                    End With


                End Using

            End Using

            Me.RaiseListChangedEvents = True

        End Sub

#End Region

    End Class

End Namespace
