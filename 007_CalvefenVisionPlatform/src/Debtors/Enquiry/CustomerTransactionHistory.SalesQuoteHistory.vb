' Holds a customer's sales quote history as two lazily fetched lists, headers and lines, both
' selected by this object's Id and the StartDate and EndDate from the base class. Each list is
' fetched the first time its property is read and then cached. InvalidateData drops both lists, so
' the next read fetches again with whatever Id and dates apply at that moment.
Imports Csla

Namespace Debtors.Enquiry

#Region "Sales Quote History"

    ''' <summary>
    ''' Sales Quote History Information
    ''' </summary>
    <Serializable()> _
    Public Class SalesQuoteHistory
        Inherits SalesTransactionHistory(Of SalesQuoteHistory)

#Region " Factory Members "

#Region " Fields "

        ''' <summary>
        ''' Registered managed field that stays Nothing until HeaderList is first read, or again
        ''' after InvalidateData.
        ''' </summary>
        Private Shared ReadOnly _HeaderListProperty As PropertyInfo(Of SalesQuoteHeaderInfoList) = _
                   RegisterProperty(Of SalesQuoteHeaderInfoList) _
                    (GetType(SalesQuoteHistory), New PropertyInfo(Of SalesQuoteHeaderInfoList)("HeaderList"))

        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of SalesQuoteLineInfoList) = _
                    RegisterProperty(Of SalesQuoteLineInfoList) _
                    (GetType(SalesQuoteHistory), New PropertyInfo(Of SalesQuoteLineInfoList)("LineList"))

#End Region

#Region " Properties "

        Public ReadOnly Property HeaderList() As SalesQuoteHeaderInfoList
            Get
                ' ReadProperty makes the null test without an authorization check, and GetProperty
                ' then returns the cached value.
                If ReadProperty(_HeaderListProperty) Is Nothing Then
                    ' Passes this object's Id as the customer id, along with the current date
                    ' range.
                    LoadProperty(_HeaderListProperty, SalesQuoteHeaderInfoList.GetList(Me.Id, Me.StartDate, Me.EndDate))
                End If
                Return GetProperty(_HeaderListProperty)
            End Get
        End Property

        Public ReadOnly Property LineList() As SalesQuoteLineInfoList
            Get
                If ReadProperty(_LineListProperty) Is Nothing Then
                    LoadProperty(_LineListProperty, SalesQuoteLineInfoList.GetList(Me.Id, Me.StartDate, Me.EndDate))
                End If
                Return GetProperty(_LineListProperty)
            End Get
        End Property

#End Region


#Region " Constructors "

        ''' <summary>
        ''' Default Constructor
        ''' </summary>
        Private Sub New()
            MyBase.New()
        End Sub

#End Region


#End Region

#Region " Methods "

        ''' <summary>
        ''' Sets both lists to Nothing instead of fetching them now, so no database call happens
        ''' until a list property is read again.
        ''' </summary>
        Public Overrides Sub InvalidateData()

            LoadProperty(_HeaderListProperty, CType(Nothing, SalesQuoteHeaderInfoList))
            LoadProperty(_LineListProperty, CType(Nothing, SalesQuoteLineInfoList))

        End Sub

#End Region


    End Class

#End Region

End Namespace
