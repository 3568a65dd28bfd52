' Holds a customer's sales invoice history, with header and line lists that are fetched lazily for
' the current date range. The data portal fetch sets only the customer id and a default range of
' last month. Each list property queries the database on first access, using Id, StartDate and
' EndDate at that moment, and keeps the result. InvalidateData clears both cached lists, so the
' next access fetches them again.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Debtors.Enquiry

    <Serializable()> _
    Public Class SalesInvoiceHistory
        Inherits SalesTransactionHistory(Of SalesInvoiceHistory)

#Region " Business Methods "

        Private Shared ReadOnly _HeaderListProperty As PropertyInfo(Of SalesInvoiceHeaderInfoList) = RegisterProperty(Of SalesInvoiceHeaderInfoList)( _
           GetType(SalesInvoiceHistory), New PropertyInfo(Of SalesInvoiceHeaderInfoList)("HeaderList"))
        ''' <summary>
        ''' Lazy loader. A missing or Nothing field triggers GetList with the current customer and
        ''' dates. GetProperty then applies CSLA read-authorization before returning the value.
        ''' </summary>
        Public ReadOnly Property HeaderList() As SalesInvoiceHeaderInfoList
            Get
                If Not FieldManager.FieldExists(_HeaderListProperty) OrElse _
                    ReadProperty(_HeaderListProperty) Is Nothing Then
                    LoadProperty(_HeaderListProperty, SalesInvoiceHeaderInfoList.GetList(Id, StartDate, EndDate))
                End If
                Return GetProperty(_HeaderListProperty)
            End Get
        End Property

        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of SalesInvoiceLineInfoList) = RegisterProperty(Of SalesInvoiceLineInfoList)( _
           GetType(SalesInvoiceHistory), New PropertyInfo(Of SalesInvoiceLineInfoList)("LineList"))
        ''' <summary>
        ''' Works the same way as HeaderList but for invoice lines, and is cached independently of
        ''' the headers.
        ''' </summary>
        Public ReadOnly Property LineList() As SalesInvoiceLineInfoList
            Get
                If Not FieldManager.FieldExists(_LineListProperty) OrElse _
                    ReadProperty(_LineListProperty) Is Nothing Then
                    LoadProperty(_LineListProperty, SalesInvoiceLineInfoList.GetList(Id, StartDate, EndDate))
                End If
                Return GetProperty(_LineListProperty)
            End Get
        End Property

        ''' <summary>
        ''' Setting both lists to Nothing makes the next access to either property fetch again. This
        ''' lets a changed date range take effect.
        ''' </summary>
        Public Overrides Sub InvalidateData()

            LoadProperty(_HeaderListProperty, CType(Nothing, SalesInvoiceHeaderInfoList))
            LoadProperty(_LineListProperty, CType(Nothing, SalesInvoiceLineInfoList))

        End Sub

#End Region

#Region " Data Access - Fetch "

        Private Sub New()
            ' Require use of factory method.
        End Sub

        ''' <summary>
        ''' Loads no transactions. It stores the customer id, defaults the range to last month and
        ''' runs the rules attached to the date range, so that its validation state reflects this
        ''' default.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of SalesInvoiceHistory, Integer))

            LoadProperty(_IdProperty, criteria.Value)
            LoadProperty(_DateRangeProperty, DateChoice.LastMonth)

            ValidationRules.CheckRules(_DateRangeProperty)

        End Sub

#End Region

    End Class

End Namespace
