' Works out how much stock value a quantity change of a product at a location carries, using the
' product's costing method: standard, average, FIFO/LIFO or serial. GetCost fills the read-only
' properties through their backing fields and runs the command through the CSLA data portal.
' DataPortal_Execute then picks the valuation and stores it in Result. The average calculation is
' the fallback for the FIFO/LIFO and serial paths whenever their stricter conditions are not met.
' Quantity is signed: positive for stock in, negative for stock out. The returned cost generally
' carries the same sign.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Extensions

Namespace Core.Transaction

   Public Class CostingEngine
      Inherits CommandBase

      Public ReadOnly Property Product As Platform.Inventory.ProductDetailInfo
      Public ReadOnly Property Location As Integer
      Public ReadOnly Property Quantity As Decimal
      Public ReadOnly Property TransactionUnitCost As Decimal?
      Public ReadOnly Property SerialNumberIds As Global.System.Collections.ObjectModel.ReadOnlyCollection(Of Int32)

      ''' <summary>
      ''' Stays 0 when there is no product, when the quantity is zero or when the costing method
      ''' matches no case.
      ''' </summary>
      Private ReadOnly Property Result As Decimal = 0

      Private Sub New()

      End Sub

      ''' <summary>
      ''' Returns a total value for the whole quantity, not a unit cost; the result is read from the
      ''' instance the portal returns.
      ''' </summary>
      Public Shared Function GetCost(product As Platform.Inventory.ProductDetailInfo, Location As Int32, Quantity As Decimal, TransactionUnitCost As Decimal?, SerialNumberIds As ObjectModel.ReadOnlyCollection(Of Int32)) As Decimal
         Dim cmd As New CostingEngine
         With cmd
            ._product = product
            ._location = Location
            ._quantity = Quantity
            ._transactionUnitCost = TransactionUnitCost
            ._serialNumberIds = SerialNumberIds
         End With
         cmd = DataPortal.Execute(cmd)
         Return cmd.Result
      End Function

      Public Shared Function GetUnitCost(product As Platform.Inventory.ProductDetailInfo, Location As Int32, Quantity As Decimal, TransactionUnitCost As Decimal?, SerialNumberIds As ObjectModel.ReadOnlyCollection(Of Int32)) As Decimal
         ' Zero quantity returns 0 instead of dividing by zero; for example a total of 50 over 5
         ' units gives 10.
         Return If(Quantity = 0, 0, GetCost(product, Location, Quantity, TransactionUnitCost, SerialNumberIds) / Quantity)
      End Function

      Protected Overrides Sub DataPortal_Execute()
         If Product IsNot Nothing AndAlso Quantity <> 0 Then
            Select Case Product.CostingMethod
               Case Enumerations.InventoryCostingMethod.Standard
                  ' Only the standard path multiplies here, because the other helpers already
                  ' return totals; for example a standard cost of 4 and a quantity of -3 give -12.
                  _Result = GetStandardCost() * Quantity
               Case Enumerations.InventoryCostingMethod.Average
                  _Result = GetAverageCost()
               Case Enumerations.InventoryCostingMethod.FIFO, Enumerations.InventoryCostingMethod.LIFO
                  _Result = GetFifoLifoCost()
               Case Enumerations.InventoryCostingMethod.Serial
                  _Result = GetSerialCost()
            End Select
         End If
      End Sub

      ''' <summary>
      ''' Last purchase cost is held per product and location, unlike standard cost, which is read
      ''' per product only.
      ''' </summary>
      Private Function GetLastCost() As Decimal
         Return Platform.Core.Data.ScalarCommand.Execute(Of Decimal)(String.Format("SELECT {0} FROM {1} 
                                  WHERE {2} = @ProductId and {3} = @LocationId",
                                          "LastPurchaseCost",
                                          "[ic].[ProductLocation]",
                                          "ProductId",
                                          "LocationId"),
                                   New Dictionary(Of String, Object) From {
                                   {"@ProductId", Me.Product.Id},
                                   {"@LocationId", Me.Location}
                                   })
      End Function

      Private Function GetStandardCost() As Decimal
         Return Platform.Core.Data.ScalarCommand.Execute(Of Decimal)(String.Format("SELECT {0} FROM {1} WHERE {2} = @ProductId",
                                          "StandardCost",
                                          "[ic].[Product]",
                                          "ProductId"),
                                               "@ProductId",
                                               Me.Product.Id)
      End Function

      ''' <summary>
      ''' Returns the change in stock value the transaction causes, based on the current balance
      ''' quantity and value at the location.
      ''' </summary>
      Private Function GetAverageCost() As Decimal
         Dim lastCost As Decimal = GetLastCost()

         Using mgr = Platform.Core.Data.ConnectionManager.GetCompanyManager(Platform.Core.Data.ConnectionManager.ConnectionType.Platform)
            Using cmd = mgr.Connection.CreateCommand()
               With cmd
                  .CommandType = CommandType.Text
                  .CommandText = String.Format("SELECT {0}, {1} FROM {2} WHERE {3} = @ProductId AND {4} = @LocationId",
                                                     "Quantity",
                                                     "Value",
                                                     "[ic].[ProductBalance]",
                                                     "ProductId",
                                                     "LocationId")

                  .Parameters.AddWithValue("@ProductId", Me.Product.Id)
                  .Parameters.AddWithValue("@LocationId", Me.Location)

                  Using drList As Platform.Core.Data.ExtendedSafeDataReader = New Platform.Core.Data.ExtendedSafeDataReader(.ExecuteReader())
                     ' Every combination of balance and quantity is handled below, so the final
                     ' Return 0 is reached only when no balance row exists.
                     If drList.Read Then
                        With drList
                           Dim currentQuantity As Decimal = .GetDecimal("Quantity")
                           Dim currentValue As Decimal = .GetDecimal("Value")

                           ' Emptying the stock removes its whole value: 10 units worth 100 with a
                           ' quantity of -10 gives -100. If the stock goes negative, the remainder
                           ' is valued at last cost: 2 units worth 20, a quantity of -5 and a last
                           ' cost of 8 give -20 + (-3 × 8) = -44.
                           If currentQuantity + Me.Quantity = 0 Then
                              'that would result in 0 quantity and 
                              'therefore 0 value
                              Return -currentValue

                           ElseIf currentQuantity + Me.Quantity < 0 Then
                              'the stock will go negative and therefore
                              'value will be last purchase cost
                              Return -currentValue + (currentQuantity + Quantity) * lastCost

                           ElseIf currentQuantity < 0 AndAlso Me.Quantity > 0 Then
                              'stock was negative and will be increased
                              If Me.TransactionUnitCost Is Nothing Then
                                 ' Clears the negative value and values the new balance at last
                                 ' cost; for example a balance of -3 worth -24, a quantity of 5
                                 ' and a last cost of 9 give 24 + 2 × 9 = 42.
                                 Return -currentValue + (currentQuantity + Quantity) * lastCost
                              Else
                                 ' Same as above, but the resulting balance is valued at the
                                 ' supplied unit cost.
                                 Return -currentValue + (currentQuantity + Quantity) * Me.TransactionUnitCost.Value
                              End If

                           ElseIf currentQuantity >= 0 AndAlso Me.Quantity > 0 Then
                              'stock was >=0 and is being increased
                              If Me.TransactionUnitCost Is Nothing Then
                                 'there's no provided unit cost, so use average cost
                                 If currentQuantity > 0 Then
                                    ' Incoming stock without a unit cost is priced at the existing
                                    ' average; 10 units worth 100 plus 5 gives 50.
                                    Return (currentValue / currentQuantity) * Me.Quantity
                                 Else
                                    ' With zero stock there is no average to use, so last cost
                                    ' prices the receipt.
                                    Return Me.Quantity * lastCost
                                 End If
                              Else
                                 'a unit cost has been provided, so use it
                                 Return Me.TransactionUnitCost.GetValueOrDefault * Me.Quantity
                              End If

                           ElseIf currentQuantity + Me.Quantity > 0 Then
                              'stock was decreased but will remain >0
                              If Me.TransactionUnitCost Is Nothing Then
                                 ' Outgoing stock is taken at average cost; 10 units worth 100
                                 ' with a quantity of -4 gives -40.
                                 Return (currentValue / currentQuantity) * Me.Quantity
                              Else
                                 ' A supplied unit cost is used only if it would not take more
                                 ' value out than the stock holds; at 10 units worth 100 and a
                                 ' quantity of -4, a unit cost of 30 (120 > 100) falls back to
                                 ' -40, while 20 gives -80.
                                 If Me.Quantity < 0 Then
                                    'stock was decreased, is transaction unit cost lower than average unit cost
                                    If currentValue - (Me.TransactionUnitCost.Value * Math.Abs(Me.Quantity)) < 0 Then
                                       Return (currentValue / currentQuantity) * Me.Quantity
                                    End If
                                 End If
                                 Return Me.TransactionUnitCost.Value * Me.Quantity
                              End If

                           End If
                        End With
                     End If
                  End Using
               End With
            End Using
         End Using

         'something's gone horribly wrong!
         Return 0

      End Function

      ''' <summary>
      ''' The stored procedure is used only when serial tracking applies in both directions,
      ''' negative stock is barred and serial ids are given; otherwise average cost applies.
      ''' Incoming stock with a unit cost is priced directly.
      ''' </summary>
      Private Function GetSerialCost() As Decimal
         If Product.IsSerialTracked AndAlso Product.AllowTrackingOnStockOut() AndAlso Product.AllowTrackingOnStockIn AndAlso Not Product.AllowNegativeStock AndAlso Not SerialNumberIds Is Nothing Then
            If Quantity >= 0 AndAlso TransactionUnitCost IsNot Nothing Then
               Return TransactionUnitCost.Value * Quantity
            Else
               ' The procedure is sent the absolute quantity, so the sign is reapplied afterwards;
               ' a quantity of -2 with a returned cost of 30 gives -30.
               Dim signage As Integer = If(Quantity >= 0, 1, -1)

               Using mgr = Platform.Core.Data.ConnectionManager.GetCompanyManager(Platform.Core.Data.ConnectionManager.ConnectionType.Platform)
                  Using cmd = mgr.Connection.CreateCommand
                     cmd.CommandType = CommandType.StoredProcedure
                     cmd.CommandText = "[ic].[getSerialCost]"
                     cmd.Parameters.AddWithValue("@ProductId", Product.Id)
                     cmd.Parameters.AddWithValue("@LocationId", Location)
                     cmd.Parameters.AddTableParameter("@SerialNumberIds", SerialNumberIds.ToList)
                     cmd.Parameters.AddWithValue("@Quantity", Math.Abs(Quantity))

                     ' @Cost is sent as 0 with money type and read back after the call as the
                     ' procedure's result.
                     Dim prmCost As SqlParameter = cmd.Parameters.AddWithValue("@Cost", 0D)
                     prmCost.SqlDbType = SqlDbType.Money
                     prmCost.Direction = ParameterDirection.InputOutput
                     cmd.ExecuteNonQuery()
                     Return Convert.ToDecimal(prmCost.Value) * signage
                  End Using
               End Using
            End If
         Else
            Return GetAverageCost()
         End If
      End Function

      ''' <summary>
      ''' FIFO and LIFO consume open cost-tracking buckets only when negative stock is barred;
      ''' otherwise average cost applies. Incoming stock with a unit cost is priced directly.
      ''' </summary>
      Private Function GetFifoLifoCost() As Decimal
         If Not Product.AllowNegativeStock Then
            If Quantity >= 0 AndAlso TransactionUnitCost IsNot Nothing Then
               Return TransactionUnitCost.Value * Quantity
            Else
               'is there enough open buckets to cover the stock out
               Dim bucketQuantity As Decimal = 0
               Dim bucketValue As Decimal = 0

               Using mgr = Platform.Core.Data.ConnectionManager.GetCompanyManager(Platform.Core.Data.ConnectionManager.ConnectionType.Platform)
                  Using cmd = mgr.Connection.CreateCommand()
                     With cmd
                        .CommandType = CommandType.Text
                        ' Buckets are ordered oldest first for FIFO and newest first for LIFO,
                        ' with CostTrackingId breaking ties on the same date.
                        .CommandText = String.Format("SELECT {0}, {1} FROM {2} WHERE {3} = @ProductId AND {4} = @LocationId AND Quantity > 0 " & _
                                                           " ORDER BY {5} {7}, {6} {7}",
                                                                "Quantity",
                                                                "Value",
                                                                "[ic].[CostTracking]",
                                                                "ProductId",
                                                                "LocationId",
                                                                "TransactionDate",
                                                                "CostTrackingId",
                                                                If(Me.Product.CostingMethod = Enumerations.InventoryCostingMethod.FIFO, "ASC", "DESC"))

                        .Parameters.AddWithValue("@ProductId", Me.Product.Id)
                        .Parameters.AddWithValue("@LocationId", Me.Location)

                        Using drList As Platform.Core.Data.ExtendedSafeDataReader = New Platform.Core.Data.ExtendedSafeDataReader(.ExecuteReader())
                           While drList.Read
                              With drList
                                 Dim currentQuantity As Decimal = .GetDecimal("Quantity")
                                 Dim currentValue As Decimal = .GetDecimal("Value")

                                 ' This branch fires on the bucket that completes the quantity,
                                 ' and only part of that bucket is charged at its unit cost. For a
                                 ' quantity of -5 with buckets of 3 units worth 30 and 4 units
                                 ' worth 48, the first is consumed whole (-3, -30) and the second
                                 ' charges 2 × 12, giving -54.
                                 If bucketQuantity - currentQuantity < 0 AndAlso (bucketQuantity - currentQuantity - Quantity) <= 0 Then
                                    Dim costValue = bucketValue
                                    If currentQuantity > 0 Then
                                       costValue -= ((-Quantity) + bucketQuantity) * (currentValue / currentQuantity)
                                    End If
                                    Return costValue
                                 Else
                                    bucketQuantity -= currentQuantity
                                    bucketValue -= currentValue
                                 End If
                              End With
                           End While

                        End Using
                     End With
                  End Using
               End Using

               ' Reached only when no bucket completed the quantity, including when there are no
               ' open buckets.
               If bucketQuantity + Quantity = 0 Then
                  'the stock in is even enought to cover the stock out that's being posted
                  'increase the cost by the bucketValue
                  Return bucketValue

               Else
                  'the stock out will go negative
                  'use the average cost
                  Return GetAverageCost()

               End If
            End If

         Else
            Return GetAverageCost()

         End If

      End Function

   End Class

End Namespace
