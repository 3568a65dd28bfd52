' Loads the barcodes recorded for one product as read-only CSLA child objects.
' ProductBarcodeInfoList.GetList opens a platform connection and queries the ProductBarcode table
' for rows whose ProductId matches the parent id. Each row goes to ProductBarcodeInfo.GetObject,
' whose Child_Fetch copies the columns into properties. Both types have private constructors, so
' instances come only through these Friend factories via the data portal.
Imports Csla
Imports Calvefen.Vision.Platform.Core

Namespace Inventory.Enquiry

    <Serializable()>
    Public NotInheritable Class ProductBarcodeInfo
        Inherits CalvefenReadOnlyBase(Of ProductBarcodeInfo)

        Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Shared ReadOnly _BarcodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Barcode)
        Public ReadOnly Property Barcode As String
            Get
                Return GetProperty(_BarcodeProperty)
            End Get
        End Property

        Shared ReadOnly _LocationProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Location)
        Public ReadOnly Property Location As String
            Get
                Return GetProperty(_LocationProperty)
            End Get
        End Property

        Shared ReadOnly _UnitOfMeasureProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.UnitOfMeasure)
        Public ReadOnly Property UnitOfMeasure As String
            Get
                Return GetProperty(_UnitOfMeasureProperty)
            End Get
        End Property

        Private Sub New()
            'No public access
        End Sub

#Region "Data Access"

        ''' <summary>
        ''' Reads whatever row the reader is on and never advances it; the list's loop calls Read
        ''' before each call.
        ''' </summary>
        Friend Shared Function GetObject(dr As Data.ExtendedSafeDataReader) As ProductBarcodeInfo
            Return DataPortal.FetchChild(Of ProductBarcodeInfo)(dr)
        End Function

        Private Sub Child_Fetch(dr As Data.ExtendedSafeDataReader)

            With dr

                ' Id is filled from ProductId, so every item in one list carries the same Id, the
                ' parent product id passed to GetList.
                LoadProperty(_IdProperty, .GetInteger("ProductId"))
                LoadProperty(_BarcodeProperty, .GetString("Barcode"))

                ' Location and UnitOfMeasure are string properties but are filled from the integer
                ' LocationId and UnitOfMeasureId columns.
                LoadProperty(_LocationProperty, .GetInteger("LocationId"))
                LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))

            End With

        End Sub

#End Region

    End Class

    <Serializable()>
    Public NotInheritable Class ProductBarcodeInfoList
        Inherits CalvefenReadOnlyListBase(Of ProductBarcodeInfoList, ProductBarcodeInfo)

#Region "Structure"

        Private Sub New()
            ' no avalability for direct run
        End Sub

#End Region

#Region "Data Access"

        Friend Shared Function GetList(parentId As Int32) As ProductBarcodeInfoList
            Return DataPortal.FetchChild(Of ProductBarcodeInfoList)(parentId)
        End Function

        Private Shadows Sub Child_Fetch(parentId As Int32)

            ' The list is unlocked so Add works, and change notifications are muted so binding
            ' does not react to each row. Both flags are restored after the load.
            IsReadOnly = False
            RaiseListChangedEvents = False

            Using cm = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using command = cm.Connection.CreateCommand

                    command.CommandType = CommandType.Text
                    ' Only the table and column names are formatted into the text. The product id
                    ' is bound through the @ProductId parameter.
                    command.CommandText = String.Format(String.Format("SELECT * FROM {0} WHERE {1} = @ProductId", "[ic].[ProductBarcode]", "ProductId"))
                    command.Parameters.AddWithValue("@ProductId", parentId)

                    ' Wrapping the raw reader lets Child_Fetch read columns by name through the
                    ' ExtendedSafeDataReader getters.
                    Using dr = New Core.Data.ExtendedSafeDataReader(command.ExecuteReader())

                        While dr.Read()

                            Add(ProductBarcodeInfo.GetObject(dr))

                        End While

                    End Using

                End Using
            End Using

            ' Reached after all rows are read. With no matching rows the list is empty but still
            ' locked.
            IsReadOnly = True
            RaiseListChangedEvents = True

        End Sub

#End Region

    End Class

End Namespace
