' Represents one product attached to a service model, as an editable child of a product list.
' Child_Fetch loads only the row's id and product id; Code, Description and Active are looked up
' in the detail cache by Product on each read, so they follow any change to Product. Insert and
' update both run one merge procedure that writes the stored id back, and delete runs its own
' procedure, all with the parent service model supplied by the data portal. A rule rejects a
' product that another item in the same parent list already holds.
Imports Csla
Imports Csla.Serialization
Imports System.Data
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Technical

Namespace Service

    <Serializable()>
    Partial Public NotInheritable Class ServiceModelProduct
        Inherits CalvefenGeneralBusinessBase(Of ServiceModelProduct)
        Implements ICloneAsNew

#Region " Business Methods "

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' Obtains a reference to this ServiceModelProduct
        ''' object's unique Id.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _ProductProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Product)
        ''' <summary>
        ''' Obtains a reference to the Product.
        ''' </summary>
        <Required>
        Public Property Product() As Integer
            Get
                Return GetProperty(_ProductProperty)
            End Get
            Set(value As Integer)
                SetProperty(_ProductProperty, value)
            End Set
        End Property

        Private ReadOnly Property ProductDetails() As ProductDetailInfo
            Get
                ' Looked up again on every access, keyed by the current Product value, so nothing
                ' here goes stale after Product is set.
                Return DetailInfoCache.GetCache.GetObject(Of ProductDetailInfo)(Product)
            End Get
        End Property

        Public ReadOnly Property Code() As String
            Get
                Return ProductDetails.Code
            End Get
        End Property

        Public ReadOnly Property Description() As String
            Get
                Return ProductDetails.Description
            End Get
        End Property

        Public ReadOnly Property Active() As Boolean
            Get
                Return ProductDetails.Active
            End Get
        End Property

#End Region

#Region " Validation Rules "

        Protected Overrides Sub OnChildChanged(ByVal e As Csla.Core.ChildChangedEventArgs)
            MyBase.OnChildChanged(e)
        End Sub

        ''' <summary>
        ''' Adds the business rules.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()
            With ValidationRules
                ' Re-checked whenever Product changes; the failure message is attached to the
                ' Product property.
                .AddRule(Of ServiceModelProduct)(AddressOf CheckUniqueProduct, _ProductProperty, 5)
            End With

        End Sub

        Private Shared Function CheckUniqueProduct(target As ServiceModelProduct, e As Csla.Validation.RuleArgs) As Boolean
            ' An item not yet in a list has nothing to compare against, so it passes.
            If target.Parent Is Nothing Then Return True

            ' The loop also reaches the target itself, which the Id test on the next line
            ' excludes.
            For Each existingProduct As ServiceModelProduct In CType(target.Parent, ServiceModelProductList)
                ' Example: items with Id 1 and Id 2 both holding product 7; checking item 2 finds
                ' item 1 and fails.
                If target.Product = existingProduct.Product AndAlso target.Id <> existingProduct.Id Then
                    e.Description = ("Duplicate products are not allowed")
                    Return False
                End If
            Next

            Return True
        End Function

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Prevents direct creation of objects.
        ''' </summary>
        Private Sub New()
            ' prevent direct creation
            Me.DisableIEditableObject = True
        End Sub

        ''' <summary>
        ''' Factory method. Loads a <see cref="ServiceModelProduct"/> object, based on given parameters.
        ''' </summary>
        ''' <param name="edr">The EDR.</param>
        ''' <returns>A reference to the fetched <see cref="ServiceModelProduct"/> object.</returns>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As ServiceModelProduct
            Return DataPortal.FetchChild(Of ServiceModelProduct)(edr)
        End Function

        Protected Overrides Sub Child_Create()
            ' Gives the new item an Id before base creation runs, so the Id test in
            ' CheckUniqueProduct can tell it apart from the list's other items.
            LoadProperty(_IdProperty, GetNextId())
            MyBase.Child_Create()
        End Sub

        ''' <summary>
        ''' Reads the current row only; the parent list calls Read and owns the reader.
        ''' </summary>
        Protected Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            ' Value properties
            LoadProperty(_IdProperty, edr.GetInteger("ServiceModelProductId"))
            LoadProperty(_ProductProperty, edr.GetInteger("ProductId"))

        End Sub

#End Region

#Region "DataAccess"
        ''' <summary>
        ''' Inserts the <see cref="ServiceModelProduct"/> object.
        ''' </summary>
        Protected Sub Child_Insert(ByVal parent As ServiceModel)
            ' Insert and update share one path because the merge procedure receives the current Id
            ' and returns the stored one.
            DoInsertUpdate(parent)
        End Sub

        ''' <summary>
        ''' Updates in the database all changes made to the <see cref="ServiceModelProduct"/> object.
        ''' </summary>
        Protected Sub Child_Update(ByVal parent As ServiceModel)
            DoInsertUpdate(parent)
        End Sub

        ''' <summary>
        ''' Self deletes the <see cref="ServiceModelProduct"/> object from database.
        ''' </summary>
        Protected Sub Child_DeleteSelf(ByVal parent As ServiceModel)
            ' Runs with the Id loaded at fetch or returned by the last merge.
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[sv].[deleteServiceModelProduct]"
                    cmd.Parameters.AddWithValue("@ServiceModelProductId", Id)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        Private Sub DoInsertUpdate(ByVal parent As ServiceModel)
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[sv].[mergeServiceModelProduct]"
                    ' Sent as input and output: the Id in hand goes in, and the procedure's value
                    ' comes back in the same parameter.
                    cmd.Parameters.AddWithValue("@ServiceModelProductId", Id).Direction = ParameterDirection.InputOutput
                    ' Links the row to the parent service model passed in by the data portal.
                    cmd.Parameters.AddWithValue("@ServiceModelId", parent.Id)
                    cmd.Parameters.AddWithValue("@ProductId", Product)
                    cmd.ExecuteNonQuery()
                    ' Replaces the locally assigned Id with the one the procedure returned, so
                    ' later updates and deletes name the stored row.
                    LoadProperty(_IdProperty, DirectCast(cmd.Parameters("@ServiceModelProductId").Value, Integer))
                End Using
            End Using
        End Sub
#End Region

#Region "NonSerialized"
        Private Sub ICloneAsNew_CloneAsNew() Implements ICloneAsNew.CloneAsNew
            ' Marking the object new makes the next save go through Child_Insert, so the copy is
            ' stored as a new row.
            MarkNew()
            ' A fresh Id keeps the clone from matching its source in the duplicate-product check
            ' and from reusing the source row's key in the merge.
            LoadProperty(_IdProperty, GetNextId)
        End Sub
#End Region

    End Class

End Namespace
