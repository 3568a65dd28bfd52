' Represents one imported pairing of a product with an alternate product as a CSLA business
' object, keyed by the two product ids. GetAlternate packs the ids and an AllowNew flag into a
' private criteria object and sends it through the data portal to DataPortal_Fetch.
' DataPortal_Fetch loads the matching [ic].[ProductAlternateImport] row, or, when none exists,
' falls back to DataPortal_Create to build a new object that carries the requested ids.
' CanWriteProperty locks both ids once they are loaded. A validation rule asks the parent list
' whether the same pair appears more than once.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Validation

Namespace Import
	<Serializable()> _
	Public Class ProductAlternateImport
		Inherits ImportBusinessBase(Of ProductAlternateImport)

#Region " Business Methods "

#Region " Properties and Methods "

    ''' <summary>
    ''' Id is read-only to callers. It is filled only by LoadProperty, from the ProductAlternateId
    ''' column in DataPortal_Fetch or from GetNextId in DataPortal_Create.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
	Public Overrides ReadOnly Property Id() As Integer
		Get
            Return GetProperty(_IdProperty)
		End Get
    End Property

    ''' <summary>
    ''' Holds the flag passed to GetAlternate. DataPortal_Fetch loads it before branching, so both
    ''' the read path and the create path carry it.
    ''' </summary>
    Private Shared ReadOnly _AllowNewProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowNew)
    Private ReadOnly Property AllowNew() As Boolean
        Get
            Return GetProperty(_AllowNewProperty)
        End Get
    End Property

    ''' <summary>
    ''' Registered for ProductCode. AddBusinessRules refers to it as the property on which the
    ''' duplicate check depends.
    ''' </summary>
    Private Shared ReadOnly _ProductProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ProductCode)
    ''' <summary>
    ''' Gets and sets the Product.
    ''' </summary>
    ''' <value>The value to assign to the Product.</value>
    <Required()>
    <ImportProperty("ProductId", "Calvefen.Vision.WinUI.Controls.RepositoryItemProductLookUpEdit")>
    <RequiredForUpdate()>
    <RequiredForNew()>
    Public Property ProductCode() As Integer
        Get
            Return GetProperty(_ProductProperty)
        End Get
		Set(ByVal value As Integer)
            SetProperty(_ProductProperty, value)
		End Set
	End Property

    Private Shared ReadOnly _AlternateProductProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.AlternateProduct)
	''' <summary>
    ''' Gets and Sets the AlternateProduct.
	''' </summary>
    ''' <value>The value to assign to the AlternateProduct.</value>
	<Required(), _
    ImportProperty("AlternateProductId", "Calvefen.Vision.WinUI.Controls.RepositoryItemProductLookUpEdit"), _
    RequiredForUpdate(), _
    RequiredForNew()> _
    Public Property AlternateProduct() As Integer
        Get
            Return GetProperty(_AlternateProductProperty)
		End Get
		Set(ByVal value As Integer)
            SetProperty(_AlternateProductProperty, value)
		End Set
	End Property

    ''' <summary>
    ''' Priority is declared to lie between 1 and Integer.MaxValue. The Integer default of 0, which
    ''' DataPortal_Create leaves in place, falls outside that range.
    ''' </summary>
    Private Shared ReadOnly _PriorityProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Priority)
    ''' <summary>
    ''' Gets and Sets the Priority.
    ''' </summary>
    ''' <value>The value to assign to the Priority.</value>
    <Required()>
    <Range(1, Integer.MaxValue)>
    <ImportProperty("Priority")>
    <RequiredForNew()>
    Public Property Priority() As Integer
        Get
            Return GetProperty(_PriorityProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_PriorityProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Notes has no Required attribute, so it is the one imported field here that may be left
    ''' empty.
    ''' </summary>
    Private Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)
    <ImportProperty("Notes")>
    Public Property Notes() As String
        Get
            Return GetProperty(_NotesProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_NotesProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Reports the product and alternate product as not writable, because that pair identifies the
    ''' row and is fixed by fetch or create. Every other property name defers to the base class.
    ''' </summary>
    Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
        If propertyName.Equals(_ProductProperty.Name) = True OrElse propertyName.Equals(_AlternateProductProperty.Name) = True Then
            Return False
        Else
            Return MyBase.CanWriteProperty(propertyName)
        End If
    End Function
#End Region

	Protected Overrides Sub AddBusinessRules()

		MyBase.AddBusinessRules()

        ' Attaches the duplicate check to AlternateProduct at rule priority 5.
        ValidationRules.AddRule(Of ProductAlternateImport)(AddressOf CheckProductAlternateOnGrid, _AlternateProductProperty, 5)
        ' A change to ProductCode re-runs the rules on AlternateProduct. The duplicate check reads
        ' both ids, so it must run whichever one changes.
        ValidationRules.AddDependentProperty(_ProductProperty, _AlternateProductProperty)
    End Sub

    ''' <summary>
    ''' Treats the row as valid unless both ids are positive and the parent is a
    ''' ProductAlternateImportList. In that case the row is valid only if the list reports no
    ''' duplicate. For example, ProductCode 0 or a row with no parent list returns True without any
    ''' lookup.
    ''' </summary>
    Private Shared Function CheckProductAlternateOnGrid(ByVal target As ProductAlternateImport, ByVal e As Csla.Validation.RuleArgs) As Boolean
        If target.ProductCode > 0 AndAlso target.AlternateProduct > 0 Then
            Dim list As ProductAlternateImportList = TryCast(target.Parent, ProductAlternateImportList)
            If Not list Is Nothing Then
                ' The message is set before the lookup, so it is already in place whenever
                ' IsDuplicate reports a duplicate and the rule returns False.
                e.Description = "Found duplicate product and alternate product combination."
                Return Not list.IsDuplicate(target.ProductCode, target.AlternateProduct)
            End If
        End If

        Return True
    End Function

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Always yields an object. It is the stored row when the pair exists, or a new object holding
    ''' the two ids when it does not.
    ''' </summary>
    Public Shared Function GetAlternate(ByVal ProductId As Integer, ByVal ProductAlternateId As Integer, ByVal AllowNew As Boolean) As ProductAlternateImport
        Return DataPortal.Fetch(Of ProductAlternateImport)(New ProductAlternateImportcriteria(ProductId, ProductAlternateId, AllowNew))
    End Function

    ''' <summary>
    ''' Marked Serializable because the data portal may carry the criteria across a process boundary
    ''' to reach DataPortal_Fetch.
    ''' </summary>
    <Serializable()>
    Private Class ProductAlternateImportcriteria

        Private _Product As Integer
        Private _ProductAlternate As Integer
        Private _AllowNew As Boolean

        Public ReadOnly Property Product() As Integer
            Get
                Return _Product
            End Get
        End Property

        Public ReadOnly Property ProductAlternate() As Integer
            Get
                Return _ProductAlternate
            End Get
        End Property

        Public ReadOnly Property AllowNew As Boolean
            Get
                Return _AllowNew
            End Get
        End Property
        
        Public Sub New(ByVal Product As Integer, ByVal ProductAlternate As Integer, AllowNew As Boolean)
            _Product = Product
            _ProductAlternate = ProductAlternate
            _AllowNew = AllowNew
        End Sub
    End Class

    ''' <summary>
    ''' Looks up the row by both ids. When there is no match, it delegates to DataPortal_Create, so
    ''' callers never receive an empty object.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As ProductAlternateImportcriteria)

        LoadProperty(_AllowNewProperty, criteria.AllowNew)
        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlCommand = ctx.Connection.CreateCommand()
                cmd.CommandType = CommandType.Text
                ' The table and column names are fixed literals placed by String.Format. The two
                ' id values are passed as SQL parameters.
                cmd.CommandText = String.Format("SELECT * FROM {0} 
                              WHERE {1} = @ProductId 
                                AND {2} = @AlternateProductId",
                          "[ic].[ProductAlternateImport]",
                          "ProductId",
                          "AlternateProductId")

                cmd.Parameters.AddWithValue("@ProductId", criteria.Product)
                cmd.Parameters.AddWithValue("@AlternateProductId", criteria.ProductAlternate)
                Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader())
                    ' When no row matches, the object is built from the criteria and the rules are
                    ' checked at once, so broken rules such as the Priority range are known before
                    ' the object is returned. Return skips the column loads below.
                    If (Not dr.Read) Then
                        DataPortal_Create(criteria)
                        CheckRules()
                        Return
                    End If

                    With dr
                        ' Only the first row returned is read into the object.
                        LoadProperty(_IdProperty, .GetInteger("ProductAlternateId"))
                        LoadProperty(_ProductProperty, dr.GetInteger("ProductId"))
                        LoadProperty(_AlternateProductProperty, dr.GetInteger("AlternateProductId"))
                        LoadProperty(_PriorityProperty, dr.GetInteger("Priority"))
                        LoadProperty(_NotesProperty, dr.GetString("Notes"))

                    End With
                End Using
            End Using
        End Using


    End Sub

    ''' <summary>
    ''' Builds a new object. Id comes from GetNextId and the two ids come from the criteria, while
    ''' Priority and Notes keep their defaults. The keys are loaded before the base create runs, and
    ''' MarkNew comes last so the object ends up flagged as new.
    ''' </summary>
    Private Overloads Sub DataPortal_Create(ByVal criteria As ProductAlternateImportcriteria)

        LoadProperty(_IdProperty, GetNextId())
        LoadProperty(_ProductProperty, criteria.Product)
        LoadProperty(_AlternateProductProperty, criteria.ProductAlternate)

        MyBase.DataPortal_Create()

        Me.MarkNew()

    End Sub

#End Region

End Class
End Namespace
