Imports Csla
Imports System.Linq.Expressions

Namespace Debtors.Enquiry

    ''' <summary>
    ''' The Generated Custom History Object that is to be
    ''' used when setting up the transaction view on the Debtor summary
    ''' This is a child object of the Debtor summary as it shares a lot of the 
    ''' Variables Required.
    ''' </summary>
    <Serializable()>
    Public Class SalesOrderHistory
        Inherits SalesTransactionHistory(Of SalesOrderHistory)

#Region " Business Methods "

        ''' <summary>
        ''' Loaded on first read of HeaderList, not when the history object is fetched.
        ''' </summary>
        Private Shared ReadOnly _HeaderListProperty As PropertyInfo(Of SalesOrderHeaderInfoList) = RegisterProperty(Of SalesOrderHeaderInfoList)(Function(c) c.HeaderList)
        ''' <summary>
        ''' Gets the Order Header List.
        ''' </summary>
        ''' <value>The Header Home List.</value>
        Public ReadOnly Property HeaderList() As SalesOrderHeaderInfoList
            Get
                ' Id is passed as the customer id. StartDate and EndDate are read at load time, so
                ' later changes to them have no effect until InvalidateData clears the list.
                If ReadProperty(Of SalesOrderHeaderInfoList)(_HeaderListProperty) Is Nothing Then
                    LoadProperty(Of SalesOrderHeaderInfoList)(_HeaderListProperty, SalesOrderHeaderInfoList.GetList(Id, StartDate, EndDate))
                End If
                Return GetProperty(Of SalesOrderHeaderInfoList)(_HeaderListProperty)
            End Get
        End Property


        ''' <summary>
        ''' Loaded on first read of LineList, independently of HeaderList.
        ''' </summary>
        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of SalesOrderLineInfoList) = RegisterProperty(Of SalesOrderLineInfoList)(Function(c) c.LineList)
        ''' <summary>
        ''' Gets the Order Line List to be used.
        ''' </summary>
        ''' <value>The Home line List.</value>
        Public ReadOnly Property LineList() As SalesOrderLineInfoList
            Get
                ' Id is passed as the customer id. StartDate and EndDate are read at load time, so
                ' later changes to them have no effect until InvalidateData clears the list.
                If ReadProperty(Of SalesOrderLineInfoList)(_LineListProperty) Is Nothing Then
                    LoadProperty(Of SalesOrderLineInfoList)(_LineListProperty, SalesOrderLineInfoList.GetList(Id, StartDate, EndDate))
                End If
                Return GetProperty(Of SalesOrderLineInfoList)(_LineListProperty)
            End Get
        End Property

#End Region

#Region " Constructor /Factory methods "
        Private Sub New()
            ' Prevent direct creation
        End Sub

#End Region

#Region " Child Data Portal methods "

        ''' <summary>
        ''' Set both lists to nothing to reload the data
        ''' </summary>
        Public Overrides Sub InvalidateData()
            ' Setting both lists to Nothing makes the next read of HeaderList or LineList fetch
            ' again with the current Id, StartDate and EndDate.
            LoadProperty(Of SalesOrderHeaderInfoList)(_HeaderListProperty, Nothing)
            LoadProperty(Of SalesOrderLineInfoList)(_LineListProperty, Nothing)
        End Sub

#End Region

    End Class

End Namespace
