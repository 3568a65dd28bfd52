' Loads a supplier's special price enquiry into a read-only list of read-only items.
' SpecialPriceInfoList.GetList goes through the CSLA data portal to its Child_Fetch. That method
' calls the stored procedure cr.getSupplierPriceEnquiry with the supplier id, the system
' processing date and the structured stock licence flag. For each returned row it asks
' SpecialPriceInfo.GetObject to build an item from the reader's current position. The list is
' unlocked and its change notifications are suspended while rows are added, then both are switched
' back on.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Common
Imports System.Data.SqlClient
Imports System.ComponentModel.DataAnnotations

Namespace Creditors.Enquiry

    ''' <summary>
    ''' One row of the enquiry result. Every value is set once by Child_Fetch from the reader, and
    ''' no property has a setter.
    ''' </summary>
    <Serializable()> _
        Public Class SpecialPriceInfo
        Inherits CalvefenReadOnlyBase(Of SpecialPriceInfo)

#Region " Variables "

#Region " Properties "

        ''' <summary>
        ''' Every item returns 0 here whatever row it came from, so two items cannot be told apart
        ''' by Id; Product and the other loaded fields are what differ between rows.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Holds the ProductId column as a plain integer key, not a product object.
        ''' </summary>
        Private Shared ReadOnly _ProductProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Product)
        Public ReadOnly Property Product() As Integer
            Get
                Return GetProperty(_ProductProperty)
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

        Private Shared ReadOnly _GroupCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.GroupCode)
        Public ReadOnly Property GroupCode() As String
            Get
                Return GetProperty(_GroupCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _GroupDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.GroupDescription)
        Public ReadOnly Property GroupDescription() As String
            Get
                Return GetProperty(_GroupDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _SortCodeCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCodeCode)
        Public ReadOnly Property SortCodeCode() As String
            Get
                Return GetProperty(_SortCodeCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _SortCodeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCodeDescription)
        Public ReadOnly Property SortCodeDescription() As String
            Get
                Return GetProperty(_SortCodeDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _TitleProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Title)
        Public ReadOnly Property Title() As String
            Get
                Return GetProperty(_TitleProperty)
            End Get
        End Property

        ''' <summary>
        ''' StartDate and EndDate come straight from the procedure via GetDateTime; nothing here
        ''' checks that StartDate falls before EndDate.
        ''' </summary>
        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.StartDate)
        Public ReadOnly Property StartDate() As Date
            Get
                Return GetProperty(_StartDateProperty)
            End Get
        End Property

        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.EndDate)
        Public ReadOnly Property EndDate() As Date
            Get
                Return GetProperty(_EndDateProperty)
            End Get
        End Property

        Private Shared ReadOnly _LastCostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.LastCost)
        Public ReadOnly Property LastCost() As Decimal
            Get
                Return GetProperty(_LastCostProperty)
            End Get
        End Property

        ''' <summary>
        ''' This is filled from the column named DiscountPrice, not DiscountedPrice, so a renamed
        ''' result column must be matched in Child_Fetch.
        ''' </summary>
        Private Shared ReadOnly _DiscountedPriceProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.DiscountedPrice)
        Public ReadOnly Property DiscountedPrice() As Decimal
            Get
                Return GetProperty(_DiscountedPriceProperty)
            End Get
        End Property

        Private Shared ReadOnly _QuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Quantity)
        Public ReadOnly Property Quantity() As Decimal
            Get
                Return GetProperty(_QuantityProperty)
            End Get
        End Property

        Private Shared ReadOnly _CurrencyCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CurrencyCode)
        Public ReadOnly Property CurrencyCode() As String
            Get
                Return GetProperty(_CurrencyCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _CurrencyDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CurrencyDescription)
        Public ReadOnly Property CurrencyDescription() As String
            Get
                Return GetProperty(_CurrencyDescriptionProperty)
            End Get
        End Property

#End Region

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' With no public constructor, callers must go through GetObject so the data portal creates
        ''' the item and runs Child_Fetch.
        ''' </summary>
        Private Sub New()
            ' require use of factory methods
        End Sub

        ''' <summary>
        ''' Friend, so only code in this assembly can call it. The reader must already sit on a row
        ''' (Read returned True), because Child_Fetch reads columns without advancing it.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As SpecialPriceInfo

            Return DataPortal.FetchChild(Of SpecialPriceInfo)(dr)

        End Function

#End Region

#Region " Data Access - Fetch "

        ''' <summary>
        ''' Fetches a Data reader object to load 
        ''' used by child collection
        ''' </summary>
        ''' <param name="edr"></param>
        ''' <remarks></remarks>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            ' Each name passed to the reader must match a column in the procedure's result set.
            ' The order of the LoadProperty calls does not matter, since each writes its own field
            ' directly, which is how a read-only object receives its values.
            With edr
                LoadProperty(_ProductProperty, .GetInteger("ProductId"))
                LoadProperty(_ProductCodeProperty, .GetString("ProductCode"))
                LoadProperty(_ProductDescriptionProperty, .GetString("ProductDescription"))
                LoadProperty(_GroupCodeProperty, .GetString("GroupCode"))
                LoadProperty(_GroupDescriptionProperty, .GetString("GroupDescription"))
                LoadProperty(_SortCodeCodeProperty, .GetString("SortCodeCode"))
                LoadProperty(_SortCodeDescriptionProperty, .GetString("SortCodeDescription"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_TitleProperty, .GetString("Title"))
                LoadProperty(_StartDateProperty, .GetDateTime("StartDate"))
                LoadProperty(_EndDateProperty, .GetDateTime("EndDate"))
                LoadProperty(_QuantityProperty, .GetDecimal("Quantity"))
                LoadProperty(_LastCostProperty, .GetDecimal("LastCost"))
                LoadProperty(_CurrencyCodeProperty, .GetString("CurrencyCode"))
                LoadProperty(_CurrencyDescriptionProperty, .GetString("CurrencyDescription"))
                ' The source column is DiscountPrice, while LastCost above is loaded unchanged, so
                ' the two prices can be compared row by row.
                LoadProperty(_DiscountedPriceProperty, .GetDecimal("DiscountPrice"))

            End With

        End Sub

#End Region

    End Class

    ''' <summary>
    ''' The read-only collection returned to callers; it is filled only by its own Child_Fetch.
    ''' </summary>
    <Serializable()> _
    Public Class SpecialPriceInfoList
        Inherits CalvefenReadOnlyListBase(Of SpecialPriceInfoList, SpecialPriceInfo)

#Region " Factory Methods "

        Private Sub New()
            ' require use of factory methods
        End Sub

        Friend Shared Function GetList(ByVal supplierId As Integer) As SpecialPriceInfoList
            Return DataPortal.FetchChild(Of SpecialPriceInfoList)(supplierId)
        End Function

#End Region

#Region " Data Access - Fetch "

        ''' <summary>
        ''' Runs one stored procedure call and turns every returned row into a SpecialPriceInfo, in
        ''' the order the procedure returns them.
        ''' </summary>
        Private Sub Child_Fetch(ByVal supplierId As Integer)

            ' Add is refused while the list is read-only, so it is unlocked first. Suspending
            ' ListChanged stops a bound view from refreshing once per added row.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            ' The nested Using blocks dispose the reader, the command and the connection manager
            ' in reverse order, even if the query throws.
            Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cn.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cr].[getSupplierPriceEnquiry]"
                    cmd.Parameters.AddWithValue("@SupplierId", supplierId)
                    ' The date sent is the SystemDate held through
                    ' UserDefaultManager.GetManager.CM, not the machine clock, so a changed system
                    ' date changes which prices come back.
                    cmd.Parameters.AddWithValue("@ProcessingDate", UserDefaultManager.GetManager.CM.SystemDate)
                    ' The licence flag goes to the procedure as a parameter, and any branching on
                    ' it happens there rather than in this code.
                    cmd.Parameters.AddWithValue("@UseStructuredStock", Licensing.LicenseRights.ModuleRights.HasStructuredStock)

                    ' Each Read moves to the next row, and GetObject consumes the current one. If
                    ' the procedure returns no rows, the loop never runs and the list stays empty.
                    ' For example, three rows give three items in row order.
                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        Do While edr.Read
                            Me.Add(SpecialPriceInfo.GetObject(edr))
                        Loop
                    End Using
                End Using
            End Using

            ' Re-locks the list and turns notifications back on, so callers receive a list they
            ' cannot add to.
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True

        End Sub

#End Region


    End Class


End Namespace
