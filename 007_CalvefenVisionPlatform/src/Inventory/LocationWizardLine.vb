' Fetches products for a destination location through the stored procedure
' [ic].[ProductLocationWizard] and turns each returned row into an editable line. GetList hands
' every argument to the list's Child_Fetch. Child_Fetch passes the product, group and sort-code
' filters as table parameters and calls LocationWizardLine.GetObject once per kept row. That
' line's own Child_Fetch builds the display strings, records whether the product already has the
' location, and starts with Include set to True. A validation rule on that existence flag raises a
' warning rather than an error.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions
Imports System.Data.SqlClient


Namespace Inventory
''' <summary>
''' Child list: it is built only through GetList, which fetches it as a CSLA child, so loading runs
''' in the caller's process without a separate root data portal round trip.
''' </summary>
<Serializable()>
Public Class LocationWizardLineList
    Inherits CalvefenBusinessListBase(Of LocationWizardLineList, LocationWizardLine)

#Region " Business Methods "

#End Region

#Region " Constructors "

    Private Sub New()
    End Sub

#End Region

#Region " Shared Methods "
    ''' <summary>
    ''' Arguments go to Child_Fetch in the same order. products, groups and sortcodes are strings
    ''' that AddTableParameter turns into table-valued parameters, and addLocation decides whether
    ''' rows without an existing product-location link are kept.
    ''' </summary>
    Public Shared Function GetList(SourceLocation As Integer, DestinationLocation As Integer, products As String, groups As String, sortcodes As String, includeInactive As Boolean, includeNonDiminishing As Boolean, addLocation As Boolean) As LocationWizardLineList
        Return DataPortal.FetchChild(Of LocationWizardLineList)(SourceLocation, DestinationLocation, products, groups, sortcodes, includeInactive, includeNonDiminishing, addLocation)
    End Function

    Private Sub Child_Fetch(SourceLocation As Integer, DestinationLocation As Integer, products As String, groups As String, sortcodes As String, includeInactive As Boolean, includeNonDiminishing As Boolean, addLocation As Boolean)
        ' List-changed events are suppressed while rows are added and turned back on at the end,
        ' so bound controls are not notified once per row.
        Me.RaiseListChangedEvents = False
        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = ctx.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[ic].[ProductLocationWizard]"
                ' CommandTimeout is measured in seconds, so ADO.NET waits up to 10000 seconds for
                ' the procedure before aborting.
                cmd.CommandTimeout = 10000

                ' Each filter string becomes a table parameter through the AddTableParameter
                ' extension, and the destination location is sent as @LocationId.
                Dim p = cmd.Parameters.AddTableParameter("@ProductId", products)
                p = cmd.Parameters.AddTableParameter("@GroupId", groups)
                p = cmd.Parameters.AddTableParameter("@SortCodeId", sortcodes)
                cmd.Parameters.AddWithValue("@IncludeInactive", includeInactive)
                cmd.Parameters.AddWithValue("@IncludeNonDiminishing", includeNonDiminishing)
                cmd.Parameters.AddWithValue("@LocationId", DestinationLocation)

                Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                    While dr.Read
                        ' With addLocation True every row is added. With it False, only rows whose
                        ' ProductLocationExists is True are kept. For example, rows flagged True,
                        ' False, True give three lines in the first case and two in the second.
                        If addLocation OrElse dr.GetBoolean("ProductLocationExists") Then
                            Me.Add(LocationWizardLine.GetObject(dr))
                        End If
                    End While
                End Using
            End Using
        End Using
        Me.RaiseListChangedEvents = True
    End Sub

#End Region
End Class


''' <summary>
''' One product row, holding read-only display strings, the ProductLocationExists flag, and the
''' user-editable Include choice.
''' </summary>
<Serializable()>
Public Class LocationWizardLine
    Inherits CalvefenGeneralBusinessBase(Of LocationWizardLine)

#Region " Business Properties and Methods "

#Region " Properties "

    ''' <summary>
    ''' Holds the ProductId column, not a separate line key.
    ''' </summary>
    Private Shared ReadOnly IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id As Integer
        Get
            Return GetProperty(IdProperty)
        End Get
    End Property

    Private Shared ReadOnly ProductCodeAndDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProductCodeAndDescription)
    Public ReadOnly Property ProductCodeAndDescription As String
        Get
            Return GetProperty(ProductCodeAndDescriptionProperty)
        End Get
    End Property

    Private Shared ReadOnly IncludeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Include)
    Public Property Include As Boolean
        Get
            Return GetProperty(IncludeProperty)
        End Get
        Set(value As Boolean)
            SetProperty(IncludeProperty, value)
        End Set
    End Property

    Private Shared ReadOnly ProductSortCodeAndDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProductSortCodeAndDescription)
    Public ReadOnly Property ProductSortCodeAndDescription As String
        Get
            Return GetProperty(ProductSortCodeAndDescriptionProperty)
        End Get
    End Property

    Private Shared ReadOnly ProductGroupCodeAndDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProductGroupCodeAndDescription)
    Public ReadOnly Property ProductGroupCodeAndDescription As String
        Get
            Return GetProperty(ProductGroupCodeAndDescriptionProperty)
        End Get
    End Property

    Private Shared ReadOnly ProductLocationCodeAndDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProductLocationCodeAndDescription)
    Public ReadOnly Property ProductLocationCodeAndDescription As String
        Get
            Return GetProperty(ProductLocationCodeAndDescriptionProperty)
        End Get
    End Property

    Private Shared ReadOnly ProductLocationExistsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ProductLocationExists)
    Public ReadOnly Property ProductLocationExists As Boolean
        Get
            Return GetProperty(ProductLocationExistsProperty)
        End Get
    End Property

#End Region

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Called once per reader row by the list. The reader must already sit on a row, because
    ''' Child_Fetch reads columns without calling Read.
    ''' </summary>
    Friend Shared Function GetObject(dr As ExtendedSafeDataReader) As LocationWizardLine
        Return DataPortal.FetchChild(Of LocationWizardLine)(dr)
    End Function

    Private Overloads Sub Child_Fetch(dr As ExtendedSafeDataReader)
        With dr
            LoadProperty(IdProperty, .GetInteger("ProductId"))
            ' Display text is the code followed by the description in brackets. For example, code
            ' A1 and description Bolt give "A1 (Bolt)".
            LoadProperty(ProductCodeAndDescriptionProperty, String.Format("{0} ({1})", .GetString("Code"), .GetString("Description")))
            ' Sort code is optional. Only SortCodeCode is tested for null, and a null gives an
            ' empty string instead of a formatted pair.
            LoadProperty(ProductSortCodeAndDescriptionProperty, If(.IsDBNull("SortCodeCode"), String.Empty, String.Format("{0} ({1})", .GetString("SortCodeCode"), .GetString("SortCodeDescription"))))
            LoadProperty(ProductGroupCodeAndDescriptionProperty, String.Format("{0} ({1})", .GetString("GroupCode"), .GetString("GroupDescription")))
            LoadProperty(ProductLocationExistsProperty, .GetBoolean("ProductLocationExists"))

            ' Every line starts with Include True, so all fetched products are selected until the
            ' user clears them. LoadProperty sets the value without running rules or marking the
            ' object dirty.
            LoadProperty(IncludeProperty, True)
        End With
    End Sub

#End Region

#Region "Validation Rules"

    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
        ' Defers entirely to the base authorization check.
        Return MyBase.CanWriteProperty(propertyName)
    End Function


    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()
        ' The rule is tied to ProductLocationExists rather than Include, so it reports on the
        ' product's existing link to the location.
        ValidationRules.AddRule(AddressOf IncludeWarning, ProductLocationExistsProperty)
    End Sub

    ''' <summary>
    ''' Returns False with Warning severity when the product already has the location. In CSLA a
    ''' warning-severity broken rule is listed but does not make the object invalid. Otherwise it
    ''' returns True.
    ''' </summary>
    Public Shared Function IncludeWarning(target As LocationWizardLine, e As Csla.Validation.RuleArgs) As Boolean
        If target.ProductLocationExists Then
            e.Severity = Csla.Validation.RuleSeverity.Warning
            e.Description = String.Format("This Product already has this Location.")
            Return False
        End If

        Return True
    End Function

#End Region

End Class
End Namespace
