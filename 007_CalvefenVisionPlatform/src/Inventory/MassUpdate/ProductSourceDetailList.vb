Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions

Namespace Inventory.MassUpdate

    ''' <summary>
    ''' Loads, as a child list, the rows returned by the [ic].[ProductMassUpdateWizard] stored
    ''' procedure and turns each row into a ProductSourceDetail. Callers use GetList, which hands
    ''' all ten arguments to the data portal, and the portal then runs Child_Fetch with them. Only
    ''' the five filter lists and the two price scale ids are sent to the database. The setting
    ''' name, new value and mark-up percentage never reach the procedure and are passed to every
    ''' item as it is built.
    ''' </summary>
    <Serializable()> _
    Public Class ProductSourceDetailList
        Inherits BusinessListBase(Of ProductSourceDetailList, ProductSourceDetail)

#Region " Business Methods "

        ''' <summary>
        ''' Being fetched as a child, the list is loaded in the caller's process and is meant to sit
        ''' under a parent object rather than be saved on its own.
        ''' </summary>
        Public Shared Function GetList(ByVal propertyToChange As String, _
                                       ByVal groups As String, _
                                       ByVal sortCodes As String, _
                                       ByVal salesTaxCodes As String, _
                                       ByVal purchasesTaxCodes As String, _
                                       ByVal costingMethods As String, _
                                       ByVal propertynewValue As String, _
                                       ByVal priceScaleFilterTarget As String, _
                                       ByVal priceScaleFilterSource As String, _
                                       ByVal markUpPerc As Decimal) As ProductSourceDetailList
            ' Arguments are forwarded in the order Child_Fetch declares them, so adding, removing
            ' or reordering a parameter means changing both signatures together.
            Return DataPortal.FetchChild(Of ProductSourceDetailList)(propertyToChange, _
                                           groups, _
                                           sortCodes, _
                                           salesTaxCodes, _
                                           purchasesTaxCodes, _
                                           costingMethods, _
                                           propertynewValue, _
                                           priceScaleFilterTarget, _
                                           priceScaleFilterSource, _
                                           markUpPerc)
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Builds one item per row returned by the stored procedure. An empty result gives an empty
        ''' list.
        ''' </summary>
        Private Sub Child_Fetch(ByVal propertyToChange As String, _
                                ByVal groups As String, _
                                ByVal sortCodes As String, _
                                ByVal salesTaxCodes As String, _
                                ByVal purchasesTaxCodes As String, _
                                ByVal costingMethods As String, _
                                ByVal propertynewValue As String, _
                                ByVal priceScaleFilterTarget As String, _
                                ByVal priceScaleFilterSource As String, _
                                ByVal markUpPerc As Decimal)

            ' Switched off during loading so adding each row raises no list-change events; it is
            ' turned back on after the reader is closed.
            RaiseListChangedEvents = False
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand
                    ' The stored procedure command type makes the schema-qualified, bracketed name
                    ' run as a procedure call rather than being parsed as SQL text.
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[ic].[ProductMassUpdateWizard]"
                    ' Each filter string is sent as a table parameter, while the price scale ids
                    ' are sent as plain values.
                    cmd.Parameters.AddTableParameter("@GroupId", groups)
                    cmd.Parameters.AddTableParameter("@SortCodeId", sortCodes)
                    cmd.Parameters.AddTableParameter("@SalesTaxCodeId", salesTaxCodes)
                    cmd.Parameters.AddTableParameter("@PurchasesTaxCodeId", purchasesTaxCodes)
                    cmd.Parameters.AddTableParameter("@CostingMethodId", costingMethods)
                    cmd.Parameters.AddWithValue("@PriceScaleTargetId", priceScaleFilterTarget)
                    cmd.Parameters.AddWithValue("@PriceScaleSourceId", priceScaleFilterSource)

                    ' Disposing the wrapper closes the reader before the command and connection
                    ' are disposed in turn.
                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        ' GetObject receives the reader positioned on the current row, so the item
                        ' must read its columns before the next Read moves on.
                        While edr.Read
                            ' Passes the same setting name and new value for every row, so each
                            ' item is validated against the same change.
                            Add(ProductSourceDetail.GetObject(edr, markUpPerc, propertyToChange, propertynewValue))
                        End While
                    End Using

                End Using
            End Using
            ' Events resume only for changes made after loading; no reset notice is raised here
            ' for the rows already added.
            RaiseListChangedEvents = True

        End Sub

#End Region

    End Class

End Namespace
