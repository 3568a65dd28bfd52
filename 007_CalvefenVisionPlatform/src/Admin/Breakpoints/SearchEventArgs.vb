' Two event-args types let breakpoint handlers shape a product search. One is raised before the
' search runs, so handlers can switch off individual search kinds or change their match type. The
' other is raised after a search finds nothing and passes the searched text.
Namespace Admin.Breakpoints
Public Class BeforeProductSearchEventArgs
    Inherits BreakpointEventArgs

    ''' <summary>
    ''' Set only by the constructor, so handlers can read them but not change them.
    ''' </summary>
    Public ReadOnly Property SupplierId As Integer = 0
    Public ReadOnly Property CustomerId As Integer = 0

    Public Property ShowAllResults As Boolean = False

    Public Property DisableBarcodeSearch As Boolean = False
    Public Property DisableProductCodeSearch As Boolean = False
    Public Property DisableCustomerSearch As Boolean = False
    Public Property DisableSupplierSearch As Boolean = False
    Public Property DisableCustomSearch As Boolean = False

    ''' <summary>
    ''' Product code searches default to a suffix wildcard and every other search kind to an exact
    ''' match. Handlers may override any of them.
    ''' </summary>
    Public Property BarcodeSearchType As ProductSearchType = ProductSearchType.ExactMatch
    Public Property ProductCodeSearchType As ProductSearchType = ProductSearchType.SuffixWildCard
    Public Property CustomerSearchType As ProductSearchType = ProductSearchType.ExactMatch
    Public Property SupplierSearchType As ProductSearchType = ProductSearchType.ExactMatch
    Public Property CustomSearchType As ProductSearchType = ProductSearchType.ExactMatch

    Public Sub New(form As System.Windows.Forms.IWin32Window, customerId As Integer, supplierId As Integer)
        MyBase.New(form)
        Me.CustomerId = customerId
        Me.SupplierId = supplierId
    End Sub

End Class

Public Class NoResultProductSearchEventArgs
    Inherits BreakpointEventArgs

    ''' <summary>
    ''' The only value a handler can set on this type; it starts at 0.
    ''' </summary>
    Public Property Result As Integer = 0
    Public ReadOnly Property SearchText As String = ""
    Public ReadOnly Property SupplierId As Integer = 0
    Public ReadOnly Property CustomerId As Integer = 0
    Public ReadOnly Property ResultsIgnored As Boolean = False

    Public Sub New(form As System.Windows.Forms.IWin32Window, customerId As Integer, supplierId As Integer, searchText As String, resultsIngored As Boolean)
        MyBase.New(form)
        Me.CustomerId = customerId
        Me.SupplierId = supplierId
        Me.SearchText = searchText
        Me.ResultsIgnored = resultsIngored
    End Sub

End Class


End Namespace
