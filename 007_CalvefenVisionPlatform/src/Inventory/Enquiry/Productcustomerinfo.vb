' Maps the customer-specific entries for a product from a caller-supplied data reader into a
' read-only list. CustomerProductInfoList.GetList reads rows until the reader is exhausted. It
' hands each row to CustomerProductInfo.GetObject, whose Child_Fetch builds display strings from
' paired code and description columns. The caller opens and owns the reader, and the list takes
' whatever rows remain after its current position.
Imports Csla
Imports Calvefen.Vision.Platform.Core

Namespace Inventory.Enquiry
    <Serializable()>
    Public Class CustomerProductInfo
        Inherits CalvefenReadOnlyBase(Of CustomerProductInfo)

        Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Shared ReadOnly _CustomerDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CustomerDescription)
        Public ReadOnly Property CustomerDescription As String
            Get
                Return GetProperty(_CustomerDescriptionProperty)
            End Get
        End Property

        Shared ReadOnly _ProductCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProductCode)
        Public ReadOnly Property ProductCode As String
            Get
                Return GetProperty(_ProductCodeProperty)
            End Get
        End Property

        Shared ReadOnly _UnitOfMeasureDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.UnitOfMeasureDescription)
        Public ReadOnly Property UnitOfMeasureDescription As String
            Get
                Return GetProperty(_UnitOfMeasureDescriptionProperty)
            End Get
        End Property

        Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)
        Public ReadOnly Property Notes As String
            Get
                Return GetProperty(_NotesProperty)
            End Get
        End Property

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Consumes only the current row; positioning is left to the list's Read loop.
        ''' </summary>
        Friend Shared Function GetObject(edr As Data.ExtendedSafeDataReader) As CustomerProductInfo
            Return DataPortal.FetchChild(Of CustomerProductInfo)(edr)
        End Function

        Private Sub Child_Fetch(edr As Data.ExtendedSafeDataReader)

            With edr

                ' Id is taken from ProductCustomerId, so each customer entry has its own key.
                LoadProperty(_IdProperty, .GetInteger("ProductCustomerId"))
                ' CustomerCode C01 with CustomerDescription Acme Stores yields "C01 (Acme
                ' Stores)". The unit of measure on the next line follows the same pattern, for
                ' example "EA (Each)".
                LoadProperty(_CustomerDescriptionProperty, String.Format("{0} ({1})", .GetString("CustomerCode"), .GetString("CustomerDescription")))
                LoadProperty(_UnitOfMeasureDescriptionProperty, String.Format("{0} ({1})", .GetString("UnitOfMeasureCode"), .GetString("UnitOfMeasureDescription")))
                ' ProductCode is read from the plain Code column with no formatting.
                LoadProperty(_ProductCodeProperty, .GetString("Code"))
                LoadProperty(_NotesProperty, .GetString("Notes"))

            End With

        End Sub

    End Class

    <Serializable()>
    Public Class CustomerProductInfoList
        Inherits CalvefenReadOnlyListBase(Of CustomerProductInfoList, CustomerProductInfo)

#Region "Factory Methods"

        Private Sub New()
        End Sub

        Friend Shared Function GetList(edr As Data.ExtendedSafeDataReader) As CustomerProductInfoList
            Return DataPortal.FetchChild(Of CustomerProductInfoList)(edr)
        End Function

        ''' <summary>
        ''' Unlocks the list for Add and silences change events during the load, then restores both
        ''' once no rows remain. No rows gives an empty, locked list.
        ''' </summary>
        Private Sub Child_Fetch(edr As Data.ExtendedSafeDataReader)
            IsReadOnly = False
            RaiseListChangedEvents = False

            While edr.Read
                Me.Add(CustomerProductInfo.GetObject(edr))
            End While

            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

End Namespace
