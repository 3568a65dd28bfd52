' Holds the child stocktake lines of a stock transaction as a CSLA child list. Lines are either
' created by a stored procedure for the given products, location, start date and batch number, or
' read from a data reader that the caller supplies. Both loading paths switch list-changed events
' off while adding rows and back on at the end. When an item is deleted and the deleted list holds
' a line that is not new, every deleted line that has tracking gets its tracking marked deleted
' too.
Imports System.ComponentModel
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Transaction.Tracking
Imports Calvefen.Vision.Platform.Extensions

Namespace Inventory.Transaction

    <Serializable()> _
    Public NotInheritable Class StocktakeLineList
        Inherits CalvefenBusinessListBase(Of StocktakeLineList, StocktakeLine)
        Implements IStocktakeLineList


#Region " Methods "

        Protected Overrides Sub OnListChanged(e As ListChangedEventArgs)
            MyBase.OnListChanged(e)
            ' The tracking step runs only when at least one deleted line is not new. If every
            ' deleted line is new, their tracking is left alone.
            If Me.ContainsDeleted And e.ListChangedType = ListChangedType.ItemDeleted Then
                DeletedList.ForEach(Sub(d)
                                        If TypeOf d Is ITrackingTransactionLine Then
                                            Dim line As ITrackingTransactionLine = d
                                            ' The null-conditional call skips tracking lines whose
                                            ' Tracking is Nothing.
                                            line.Tracking?.MarkDeleted()
                                        End If
                                    End Sub)
            End If
        End Sub

        Friend Function ContainsDeleted() As Boolean
            ' An empty deleted list gives False.
            Return Me.DeletedList.Any(Function(s) Not s.IsNew)
        End Function


#End Region

#Region " Factory "

        ''' <summary>
        ''' The private constructor forces creation through NewList or GetList. Those go through the
        ''' data portal to Child_Create or Child_Fetch.
        ''' </summary>
        Private Sub New()

        End Sub


        ''' <summary>
        ''' Factory method. Creates a new <see cref="StocktakeLineList" /> collection.
        ''' </summary>
        ''' <returns>A reference to the created collection.</returns>
        Public Shared Function NewList(products As List(Of Integer), LocationId As Integer, startdate As Date, startBatchNo As Integer) As StocktakeLineList

            Return DataPortal.CreateChild(Of StocktakeLineList)(products, LocationId, startdate, startBatchNo)

        End Function

        ''' <summary>
        ''' Factory method. Loads a <see cref="StocktakeLineList" /> collection, based on given criteria.
        ''' </summary>
        ''' <param name="edr">The data reader.</param>
        Public Shared Function GetList(edr As ExtendedSafeDataReader) As StocktakeLineList

            Return DataPortal.FetchChild(Of StocktakeLineList)(edr)

        End Function

        Private Sub Child_Create(products As List(Of Integer), LocationId As Integer, startdate As Date, startBatchNo As Integer)
            RaiseListChangedEvents = False

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[ic].[createStocktakeList]"

                    ' The product ids are joined into one comma-separated string before being
                    ' passed as a table parameter. For example, 3, 7 and 12 become "3,7,12".
                    cmd.Parameters.AddTableParameter("@ProductId", String.Join(",", products.Select(Function(obj) obj.ToString).ToArray))
                    cmd.Parameters.AddWithValue("@LocationId", LocationId)
                    cmd.Parameters.AddWithValue("@StartDate", startdate)
                    cmd.Parameters.AddWithValue("@DateInclusive", 1) 'add stock on before this date not startdate
                    cmd.Parameters.AddWithValue("@BatchNo", startBatchNo)


                    Using edr = New ExtendedSafeDataReader(cmd.ExecuteReader)
                        With edr
                            While .Read
                                ' Each row becomes a new line through NewObject, whereas
                                ' Child_Fetch builds existing lines with GetObject.
                                Me.Add(StocktakeLine.NewObject(edr))
                            End While
                        End With
                    End Using
                End Using
            End Using
            RaiseListChangedEvents = True
        End Sub

        ''' <summary>
        ''' The reader belongs to the caller and is not disposed here. Rows are added until Read
        ''' returns False.
        ''' </summary>
        Private Sub Child_Fetch(edr As ExtendedSafeDataReader)
            RaiseListChangedEvents = False

            With edr
                While .Read
                    Add(StocktakeLine.GetObject(edr))
                End While
            End With
            RaiseListChangedEvents = True
        End Sub


#End Region

#Region " Properties "

        Public ReadOnly Property RootParent() As IStockTransaction Implements IStocktakeLineList.RootParent

            Get
                ' TryCast yields Nothing when there is no parent or the parent is not an
                ' IStockTransaction.
                Return TryCast(Me.Parent, IStockTransaction)
            End Get

        End Property

#End Region

    End Class

End Namespace
