' Runs a wizard that fetches product lines for a source and destination location and then hands
' the chosen products to the [ic].[mergeProductLocationWizard] procedure. A caller creates the
' object with GetObject, which checks access and seeds default filters, then sets the locations
' and filters and calls PopulateProductList to fill ProductLines. ProductLinesTicked,
' ProductLinesTotalCount, LocationObjectIsValid and ExecuteMassUpdate all read that list, so
' PopulateProductList must run first. ExecuteMassUpdate joins the ids of valid, ticked lines into
' one comma-separated string and sends them, with fixed defaults, in a single call. The object
' also implements ILockableObject with a constant description and id.
Imports System.Linq
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation
Imports System.Text
Namespace Inventory
<Serializable()> _
Public Class LocationWizard
    Inherits Core.CalvefenBusinessBase(Of LocationWizard)
    Implements Core.ILockableObject


#Region " Business Methods "

    Private Shared ReadOnly _IdProperty As PropertyInfo(Of System.Int32) = RegisterProperty(Of System.Int32)(Function(c) c.Id)

    Public Overrides ReadOnly Property Id() As System.Int32
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    Private Shared ReadOnly _SourceLocationProperty As PropertyInfo(Of System.Int32) = RegisterProperty(Of System.Int32)(Function(c) c.SourceLocation)
    Public Property SourceLocation() As System.Int32
        Get
            Return GetProperty(_SourceLocationProperty)
        End Get
        Set(ByVal Value As System.Int32)
            ' This setter uses LoadProperty, so changing SourceLocation runs no rules, raises no
            ' property-changed notice and does not mark the object dirty, unlike
            ' DestinationLocation.
            LoadProperty(_SourceLocationProperty, Value)
        End Set
    End Property

    Private Shared ReadOnly _DestinationLocationProperty As PropertyInfo(Of System.Int32) = RegisterProperty(Of System.Int32)(Function(c) c.DestinationLocation)
    <[Required]()> _
    Public Property DestinationLocation() As System.Int32
        Get
            Return GetProperty(_DestinationLocationProperty)
        End Get
        Set(ByVal Value As System.Int32)
            SetProperty(_DestinationLocationProperty, Value)
        End Set
    End Property

    Private Shared ReadOnly _ProductProperty As PropertyInfo(Of System.String) = RegisterProperty(Of System.String)(Function(c) c.Product)
    <ReportRequired()> _
    Public Property Product() As System.String
        Get
            Return GetProperty(_ProductProperty)
        End Get
        Set(ByVal Value As System.String)
            SetProperty(_ProductProperty, Value)
        End Set
    End Property

    Private Shared ReadOnly _ProductGroupProperty As PropertyInfo(Of System.String) = RegisterProperty(Of System.String)(Function(c) c.ProductGroup)
    <ReportRequired()> _
    Public Property ProductGroup() As System.String
        Get
            Return GetProperty(_ProductGroupProperty)
        End Get
        Set(ByVal Value As System.String)
            SetProperty(_ProductGroupProperty, Value)
        End Set
    End Property

    Private Shared ReadOnly _SortCodeProperty As PropertyInfo(Of System.String) = RegisterProperty(Of System.String)(Function(c) c.SortCode)
    <ReportRequired()> _
    Public Property SortCode() As System.String
        Get
            Return GetProperty(_SortCodeProperty)
        End Get
        Set(ByVal Value As System.String)
            SetProperty(_SortCodeProperty, Value)
        End Set
    End Property

    Private Shared ReadOnly _IncludeInactiveProperty As PropertyInfo(Of System.Boolean) = RegisterProperty(Of System.Boolean)(Function(c) c.IncludeInactive)
    Public Property IncludeInactive() As System.Boolean
        Get
            Return GetProperty(_IncludeInactiveProperty)
        End Get
        Set(ByVal Value As System.Boolean)
            SetProperty(_IncludeInactiveProperty, Value)
        End Set
    End Property

    Private Shared ReadOnly _IncludeNonDiminishingProperty As PropertyInfo(Of System.Boolean) = RegisterProperty(Of System.Boolean)(Function(c) c.IncludeNonDiminishing)
    Public Property IncludeNonDiminishing() As System.Boolean
        Get
            Return GetProperty(_IncludeNonDiminishingProperty)
        End Get
        Set(ByVal Value As System.Boolean)
            SetProperty(_IncludeNonDiminishingProperty, Value)
        End Set
    End Property

    Private Shared ReadOnly _AddLocationToProductProperty As PropertyInfo(Of System.Boolean) = RegisterProperty(Of System.Boolean)(Function(c) c.AddLocationToProduct)
    <[Required]()> _
    Public Property AddLocationToProduct() As System.Boolean
        Get
            Return GetProperty(_AddLocationToProductProperty)
        End Get
        Set(ByVal Value As System.Boolean)
            SetProperty(_AddLocationToProductProperty, Value)
        End Set
    End Property

    ''' <summary>
    ''' Only PopulateProductList sets this list; the getter uses ReadProperty, so no read
    ''' authorization check is applied.
    ''' </summary>
    Protected Shared ReadOnly _ProductLinesProperty As PropertyInfo(Of LocationWizardLineList) = RegisterProperty(Of LocationWizardLineList)(Function(c) c.ProductLines)
    Public ReadOnly Property ProductLines() As LocationWizardLineList
        Get
            Return ReadProperty(_ProductLinesProperty)
        End Get
    End Property

    Protected Shared ReadOnly _ProductLinesTickedProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ProductLinesTicked)
    Public ReadOnly Property ProductLinesTicked() As Integer
        Get
            ' The registered property's stored value is not used; each read recounts the lines
            ' whose Include is True.
            Return (From obj In ProductLines
                    Where obj.Include = True).Count
        End Get
    End Property

    Public ReadOnly Property ProductLinesTotalCount() As Integer
        Get
            Return ProductLines.Count
        End Get
    End Property

    Public Sub PopulateProductList()

        ' Each call replaces ProductLines with a freshly fetched list, so ticks made on the
        ' previous list are lost; all eight criteria are read at the moment of the call.
        SetProperty(_ProductLinesProperty, LocationWizardLineList.GetList(SourceLocation, DestinationLocation, Product, ProductGroup, SortCode, IncludeInactive, IncludeNonDiminishing, AddLocationToProduct))


    End Sub

    ''' <summary>
    ''' Sends one stored-procedure call for all chosen lines, and a line is sent only if it is both
    ''' valid and ticked.
    ''' </summary>
    Public Sub ExecuteMassUpdate()

        Dim strProducts As String = ""
        Dim strBuilderProducts As New StringBuilder

        For Each item In ProductLines
            If item.IsValid Then
                If item.Include = True Then

                    ' Each id is followed by a comma, so ids 12 and 40 build '12,40,'.
                    Dim temp As String = String.Format("{0},", item.Id)
                    strBuilderProducts.Append(temp)

                End If
            End If
        Next

        ' When no valid ticked line exists the builder is empty and there is nothing to merge.
        If strBuilderProducts.Length = 0 Then Return
        ' Removing the last character drops the trailing comma, turning '12,40,' into '12,40'; the
        ' early return above ensures the builder holds at least one character here.
        strProducts = strBuilderProducts.Remove(strBuilderProducts.Length - 1, 1).ToString

        ' Uses the MassUpdate connection type, and the 600-second timeout applies to this single
        ' call covering every selected product.
        Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.MassUpdate)
            Using cmd = mgr.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[ic].[mergeProductLocationWizard]"
                cmd.CommandTimeout = 600
                cmd.Parameters.AddTableParameter("@ProductIds", strProducts)
                cmd.Parameters.AddWithValue("@SourceLocationId", SourceLocation)
                cmd.Parameters.AddWithValue("@LocationId", DestinationLocation)
                ' Apart from the product ids, the two location ids and the user name, every
                ' parameter is a fixed constant, so per-location settings cannot be chosen through
                ' this wizard.
                cmd.Parameters.AddWithValue("@BinNo", String.Empty)
                cmd.Parameters.AddWithValue("@ReorderLevel", 0)
                cmd.Parameters.AddWithValue("@MaximumLevel", -1)
                cmd.Parameters.AddWithValue("@DaysToDeliver", 0)
                cmd.Parameters.AddWithValue("@AllowSales", 1)
                cmd.Parameters.AddWithValue("@AllowPurchases", 1)
                cmd.Parameters.AddWithValue("@AllowJobs", 1)
                cmd.Parameters.AddWithValue("@AllowService", 1)
                cmd.Parameters.AddWithValue("@AllowInventory", 1)
                cmd.Parameters.AddWithValue("@AlternatePurchaseLocationId", DBNull.Value)
                cmd.Parameters.AddWithValue("@LastPurchaseCost", 0)
                ' The user name is taken from the current principal at the moment the update runs.
                cmd.Parameters.AddWithValue("@LastModifiedBy", Security.Principal.CurrentPrincipal().UserName)
                cmd.Parameters.AddWithValue("@ApplicationKey", "Vision453609U")

                cmd.ExecuteNonQuery()

            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Returns True when at least one line is ticked; it counts ticked lines without checking
    ''' IsValid, whereas ExecuteMassUpdate also requires IsValid before sending a line.
    ''' </summary>
    Public Function LocationObjectIsValid() As Boolean
        Dim isValid As Boolean

        Dim [Current] As LocationWizardLineList = Me.ProductLines()
        Dim LineCount As Integer = (From obj In [Current]
                                    Where obj.Include = True).Count
        If LineCount < 1 Then isValid = False Else isValid = True

        Return isValid

    End Function

    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
        Return MyBase.CanWriteProperty(propertyName)
    End Function

    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()

    End Sub

#End Region

#Region " Constructors "
    Private Sub New()
    End Sub

#End Region

#Region " Factory Methods "

    Public Shared Function GetObject() As LocationWizard
        ' The access check runs before the data portal is reached, so an unauthorised user gets a
        ' SecurityException reading 'User not authorised to Edit a LocationWizard' and no object
        ' is created.
        If Not CanAccess() Then Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Edit", GetType(LocationWizard).Name))
        Return DataPortal.Create(Of LocationWizard)()
    End Function


#End Region

#Region " Data Access "

    ''' <summary>
    ''' Seeds a new wizard's starting values: the three filters set to '-2', inactive products
    ''' excluded, non-diminishing products included and AddLocationToProduct off, while both
    ''' locations stay at 0. LoadProperty keeps these from counting as user edits, and CheckRules
    ''' then evaluates the business rules so broken rules are known before the user changes
    ''' anything.
    ''' </summary>
    Protected Overrides Sub DataPortal_Create()


        LoadProperty(_IdProperty, GetNextId())

        LoadProperty(_ProductProperty, "-2")
        LoadProperty(_ProductGroupProperty, "-2")
        LoadProperty(_SortCodeProperty, "-2")

        LoadProperty(_IncludeInactiveProperty, False)
        LoadProperty(_IncludeNonDiminishingProperty, True)

        LoadProperty(_AddLocationToProductProperty, False)


        CheckRules()

    End Sub

#End Region


    ''' <summary>
    ''' The lock description is a fixed text, the same for every instance.
    ''' </summary>
    Private ReadOnly Property Description() As String Implements Core.ILockableObject.Description
        Get
            Return "Location Update Wizard"
        End Get
    End Property

    ''' <summary>
    ''' Every instance reports lock id 1, so all instances of this wizard present the same id to
    ''' ILockableObject.
    ''' </summary>
    Private ReadOnly Property ObjectId() As Integer Implements Core.ILockableObject.Id
        Get
            Return 1
        End Get
    End Property

End Class


End Namespace
