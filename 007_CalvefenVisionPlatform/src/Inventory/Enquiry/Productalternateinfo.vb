' Turns rows from a data reader supplied by the caller into a read-only list of a product's
' alternative products. AlternativeProductInfoList.GetList takes the reader and advances it row by
' row. It passes each positioned row to AlternativeProductInfo.GetObject, whose Child_Fetch copies
' the columns into read-only properties. The caller owns the query and the reader; the list
' consumes rows from the reader's current position to its end.
Imports Csla
Imports Calvefen.Vision.Platform.Core

Namespace Inventory.Enquiry
    <Serializable()>
    Public Class AlternativeProductInfo
        Inherits CalvefenReadOnlyBase(Of AlternativeProductInfo)

        Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Shared ReadOnly _PriorityProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Priority)
        Public ReadOnly Property Priority As Integer
            Get
                Return GetProperty(_PriorityProperty)
            End Get
        End Property

        Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Public ReadOnly Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
        Public ReadOnly Property Active As Boolean
            Get
                Return GetProperty(_ActiveProperty)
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
        ''' Uses only the current row; the list's loop is what moves the reader forward.
        ''' </summary>
        Friend Shared Function GetObject(edr As Data.ExtendedSafeDataReader) As AlternativeProductInfo
            Return DataPortal.FetchChild(Of AlternativeProductInfo)(edr)
        End Function

        Private Sub Child_Fetch(edr As Data.ExtendedSafeDataReader)

            With edr

                ' Id comes from the ProductAlternateId column rather than from a product id
                ' column.
                LoadProperty(_IdProperty, .GetInteger("ProductAlternateId"))
                LoadProperty(_PriorityProperty, .GetInteger("Priority"))
                ' Code A100 and Description Blue widget produce the single display string "A100
                ' (Blue widget)".
                LoadProperty(_DescriptionProperty, String.Format("{0} ({1})", .GetString("Code"), .GetString("Description")))
                LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                LoadProperty(_NotesProperty, .GetString("Notes"))

            End With

        End Sub

    End Class

    <Serializable()>
    Public Class AlternativeProductInfoList
        Inherits CalvefenReadOnlyListBase(Of AlternativeProductInfoList, AlternativeProductInfo)

#Region "Factory Methods"

        Private Sub New()
        End Sub

        Friend Shared Function GetList(edr As Data.ExtendedSafeDataReader) As AlternativeProductInfoList
            Return DataPortal.FetchChild(Of AlternativeProductInfoList)(edr)
        End Function

        ''' <summary>
        ''' The list is opened for Add and notifications are silenced while rows are read. It is
        ''' relocked once Read returns False, which gives an empty list if the reader has no rows
        ''' left.
        ''' </summary>
        Private Sub Child_Fetch(edr As Data.ExtendedSafeDataReader)
            IsReadOnly = False
            RaiseListChangedEvents = False

            While edr.Read
                Me.Add(AlternativeProductInfo.GetObject(edr))
            End While

            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

End Namespace
