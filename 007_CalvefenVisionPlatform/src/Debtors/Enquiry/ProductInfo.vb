' Read-only enquiry model for the products linked to one customer. ProductInfoList.GetList asks
' the CSLA data portal for a child fetch, whose Child_Fetch runs [dr].[getCustomerProductEnquiry]
' for that customer. For each result row it calls ProductInfo.GetObject, which builds one
' ProductInfo from the shared reader. Each product loads its columns once and exposes them through
' read-only getters.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Debtors.Enquiry

    ''' <summary>
    ''' One product row for a customer. It carries both the customer's own product code and the
    ''' standard product code.
    ''' </summary>
    <Serializable()> _
    Public Class ProductInfo
        Inherits CalvefenReadOnlyBase(Of ProductInfo)

#Region " Properties "

        ''' <summary>
        ''' Id and Product are both loaded from the ProductId column, so they always hold the same
        ''' number.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Int32
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _ProductProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.Product)
        Public ReadOnly Property Product() As Int32
            Get
                Return GetProperty(_ProductProperty)
            End Get
        End Property

        ''' <summary>
        ''' Loaded from its own CustomerProductCode column, separate from ProductCode below.
        ''' </summary>
        Private Shared ReadOnly _CustomerProductCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CustomerProductCode)
        Public ReadOnly Property CustomerProductCode() As String
            Get
                Return GetProperty(_CustomerProductCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _ProductCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProductCode)
        Public ReadOnly Property ProductCode() As String
            Get
                Return GetProperty(_ProductCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _ProductDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProductDescription)
        Public ReadOnly Property ProductDescription() As String
            Get
                Return GetProperty(_ProductDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _UnitOfMeasureCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.UnitOfMeasureCode)
        Public ReadOnly Property UnitOfMeasureCode() As String
            Get
                Return GetProperty(_UnitOfMeasureCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _UnitOfMeasureDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.UnitOfMeasureDescription)
        Public ReadOnly Property UnitOfMeasureDescription() As String
            Get
                Return GetProperty(_UnitOfMeasureDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)
        Public ReadOnly Property Notes() As String
            Get
                Return GetProperty(_NotesProperty)
            End Get
        End Property

#End Region

#Region " Business Methods "

#End Region

#Region " Common Factory Methods "

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Non-public so that instances come only through the CSLA data portal.
        ''' </summary>
        Protected Sub New()
            ' Preventing public scope
        End Sub

        ''' <summary>
        ''' Called once per row by ProductInfoList. FetchChild passes the positioned reader on to
        ''' Child_Fetch.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As ProductInfo
            Return DataPortal.FetchChild(Of ProductInfo)(dr)
        End Function

        ''' <summary>
        ''' Reads only the current row. The caller's Read loop advances the reader, and the column
        ''' names must match the stored procedure's result set.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr

                LoadProperty(_IdProperty, .GetInteger("ProductId"))
                LoadProperty(_ProductProperty, .GetInteger("ProductId"))
                LoadProperty(_CustomerProductCodeProperty, .GetString("CustomerProductCode"))
                LoadProperty(_ProductCodeProperty, .GetString("ProductCode"))
                LoadProperty(_ProductDescriptionProperty, .GetString("ProductDescription"))
                LoadProperty(_UnitOfMeasureCodeProperty, .GetString("UnitOfMeasureCode"))
                LoadProperty(_UnitOfMeasureDescriptionProperty, .GetString("UnitOfMeasureDescription"))
                LoadProperty(_NotesProperty, .GetString("Notes"))

            End With
        End Sub

#End Region

    End Class

    <Serializable()> _
    Public Class ProductInfoList
        Inherits CalvefenReadOnlyListBase(Of ProductInfoList, ProductInfo)

#Region " Business Methods "

#End Region

#Region " Common Factory Methods "

        Private Sub New()
        End Sub

#End Region

#Region " Child Data Access "

#End Region

#Region " Root Data Access "

        ''' <summary>
        ''' Uses FetchChild rather than Fetch, so the data portal calls Child_Fetch below directly
        ''' with the customer id and needs no criteria class, even though the list opens its own
        ''' connection.
        ''' </summary>
        Friend Shared Function GetList(ByVal customerId As Integer) As ProductInfoList
            Return DataPortal.FetchChild(Of ProductInfoList)(customerId)
        End Function


        Private Sub Child_Fetch(ByVal customerId As Integer)

            ' Lifts the read-only flag so Add works, and mutes list-changed events while rows are
            ' added.
            IsReadOnly = False
            RaiseListChangedEvents = False

            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[dr].[getCustomerProductEnquiry]"

                    ' The customer id is the only filter. Which rows come back, and in what order,
                    ' depends on the stored procedure.
                    cmd.Parameters.AddWithValue("@CustomerId", customerId)

                    Using edr = New ExtendedSafeDataReader(cmd.ExecuteReader)

                        While edr.Read()
                            Me.Add(ProductInfo.GetObject(edr))
                        End While

                    End Using

                End Using
            End Using

            ' Restored after all rows are added, which makes the list read-only again and turns
            ' notifications back on.
            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

#End Region

    End Class
End Namespace
