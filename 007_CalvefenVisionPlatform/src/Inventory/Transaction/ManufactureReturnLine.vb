' Models one line of a manufacture return: an assembly moved out of a source location and into a
' destination location. The line checks that enough stock is on hand, that the return does not
' exceed what was issued, and which fields may be edited. It also saves itself and its tracking
' children through stored procedures. The list class holds the lines for a parent transaction. It
' keeps its lines dirty and its materials in step when lines are added or removed, and it blocks
' new lines once materials exist.
Imports Csla
Imports Csla.Core
Imports Csla.Validation
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core.BusinessRules
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Core.Extensions
Imports Calvefen.Vision.Platform.Core.Security
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Transaction.Layouts
Imports Calvefen.Vision.Platform.Core.Transaction.Tracking
Imports Calvefen.Vision.Platform.Core.Windows
Imports Calvefen.Vision.Platform.Extensions

Namespace Inventory.Transaction
	<Serializable>
	Public NotInheritable Class ManufactureReturnLine
		Inherits ManufactureTransactionLine(Of ManufactureReturnLine)

#Region " Properties "

		''' <summary>
		''' False marks the line as outbound from its source location. CanWriteProperty passes this
		''' value to decide whether tracking may be edited.
		''' </summary>
		Protected Overrides ReadOnly Property StockIn As Boolean
			Get
				Return False
			End Get
		End Property

		Protected Overrides ReadOnly Property TrackingTransactionType As TransactionType
			Get
				Return Enumerations.TransactionType.ManufactureReturn
			End Get
		End Property

#End Region

		''' <summary>
		''' Runs on every save, posted or not. When posting, the tracking child is marked dirty so
		''' that it is written again even if unchanged. BypassPropertyChecks lets this happen
		''' without rule or authorization checks.
		''' </summary>
		Private Sub OnBeforeInsertUpdate(IsPosted As Boolean)
			If IsPosted Then
				Using BypassPropertyChecks
					If Tracking IsNot Nothing Then
						Tracking.MarkAsDirty()
					End If
				End Using
			End If
			DeleteOldTrackingDetails()
		End Sub

		''' <summary>
		''' Copies another line's locations in swapped order, so its destination becomes this line's
		''' source. LoadProperty sets them directly, without the CanWriteProperty checks or rule
		''' runs.
		''' </summary>
		Friend Sub ReverseSourceAndDestinationLocations(line As IManufactureTransactionLine)
			LoadProperty(_SourceLocationProperty, line.DestinationLocation)
			LoadProperty(_DestinationLocationProperty, line.SourceLocation)
		End Sub

		''' <summary>
		''' Edits inside the tracking child are reported as a change to the Tracking property. This
		''' re-runs its rules and marks the line changed.
		''' </summary>
		Protected Overrides Sub OnChildChanged(e As ChildChangedEventArgs)
			MyBase.OnChildChanged(e)

			If TypeOf (e.ChildObject) Is TransactionLineTracking Then
				PropertyHasChanged(_TrackingProperty.Name)
			End If
		End Sub

		''' <summary>
		''' Tracking is editable only when the product needs tracking for stock going out.
		''' </summary>
		Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
			If propertyName.Equals(_TrackingProperty.Name) Then
				Return ProductDetails.IsTrackingRequired(Me.StockIn)
			ElseIf propertyName.Equals(_QuantityProperty.Name) Then
				' Quantity is locked for a line copied from a source order line when the root
				' transaction's source type is ManufactureReturnTransfer.
				If Me.SourceOrderLineId <> 0 _
				  AndAlso Me.RootParent?.SourceTransactionType = TransactionType.ManufactureReturnTransfer Then
					Return False
				End If
				Return MyBase.CanWriteProperty(propertyName)
			ElseIf propertyName.Equals(_SourceLocationProperty.Name) Then
				' Source location is fixed once a line has both an assembly and a source order
				' line.
				Return Me.Assembly = 0 OrElse SourceOrderLineId = 0
			ElseIf propertyName.Equals(_DestinationLocationProperty.Name) Then
				' Destination follows the same rule and is also locked while the root has any
				' materials. A missing root counts as having none.
				Return (Me.Assembly = 0 OrElse SourceOrderLineId = 0) AndAlso Not If(Me.RootParent?.Materials.Any, False)
			Else
				Return MyBase.CanWriteProperty(propertyName)
			End If
		End Function

#Region " Business Rules "

		Protected Overrides Sub AddBusinessRules()
			MyBase.AddBusinessRules()

			' Changes to Assembly or SourceLocation re-run the Quantity rules through the
			' dependencies below. The stock check at priority 1 is ordered before the
			' issued-quantity check at priority 2.
			ValidationRules.AddRule(AddressOf IsValidAssemblyToReturn, _AssemblyProperty, 2)
			ValidationRules.AddRule(AddressOf ValidateStockOnHand, _QuantityProperty, 1)
			ValidationRules.AddRule(AddressOf ValidateQuantityReturned, _QuantityProperty, 2)
			ValidationRules.AddDependentProperty(_AssemblyProperty, _QuantityProperty)
			ValidationRules.AddDependentProperty(_SourceLocationProperty, _QuantityProperty)

			ValidationRules.AddTrackingRules(Of ManufactureReturnLine)(_AssemblyProperty, _SourceLocationProperty, _QuantityProperty, _TrackingProperty)
		End Sub

		Protected Shared Function ValidateQuantityReturned(target As ManufactureReturnLine, e As RuleArgs) As Boolean
			If target.SourceOrderLineId <= 0 OrElse target.QuantityOrdered = 0 Then
				Return True
			End If

			If target.QuantityIssued < target.QuantityReturned + target.Quantity Then
				e.Description = "Quantity returned cannot be more than what has been issued less previously returned."
				Return False
			End If

			Return True
		End Function

		''' <summary>
		''' Explodable assemblies always pass. Others pass only when the root's source transaction
		''' type is ManufactureIssue. A missing root falls back to ManufactureOrder, so it fails.
		''' </summary>
		Private Shared Function IsValidAssemblyToReturn(target As ManufactureReturnLine, e As RuleArgs) As Boolean
			If Not target.AssemblyDetails.IsExplodable Then
				Dim SourceOrderTransactionType As TransactionType? = target.RootParent?.SourceTransactionType
				If If(SourceOrderTransactionType, TransactionType.ManufactureOrder) <> TransactionType.ManufactureIssue Then
					e.Description = "Cannot explode assembly into its components as defined by the assembly"
					Return False
				End If
			End If

			Return True
		End Function

		''' <summary>
		''' Base quantity of the same product that the other lines of this return already take out
		''' of the location.
		''' </summary>
		Private Function GetStockUsedForLocation(locationId As Integer, productId As Integer) As Decimal
			' Outside a ManufactureReturnLineList there are no sibling lines, so nothing is
			' counted.
			Dim lines = TryCast(Me.Parent, ManufactureReturnLineList)
			If lines Is Nothing Then Return 0D
			' Each sibling's quantity is converted to base units and rounded to 4 places, the same
			' way ValidateStockOnHand rounds this line.
			Return lines.Where(Function(line) line IsNot Me AndAlso line.SourceLocation = locationId AndAlso line.Product = productId) _
						.Sum(Function(line) Math.Round(line.Quantity * line.UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero))
		End Function

		''' <summary>
		''' Without a root transaction there are no defaults to read, so the check passes.
		''' </summary>
		Private Shared Function ValidateStockOnHand(target As ManufactureReturnLine, e As RuleArgs) As Boolean
			Dim RootParent = target.RootParent
			If RootParent Is Nothing Then Return True

			Dim ProductDetails As ProductDetailInfo = target.ProductDetails
			Dim _Quantity As Decimal = target.Quantity
			Dim WarnOnNegativeStockMovement As Boolean = RootParent.Defaults.IC.WarnOnNegativeStockMovement

			With target
				Dim StockOnHand As Decimal = ProductDetails.GetStockOnHand(target.SourceLocation)

				' The check runs only for valid, active, diminishing-stock products at a valid
				' location with a positive base quantity. Products that allow negative stock are
				' skipped unless warnings are on. Example: on hand 10, siblings use 4, and
				' quantity 4 at factor 2 gives 8, so 10 − 4 − 8 = −2 and the rule fails. Quantity
				' 3 gives 0, which passes.
				If ProductDetails.IsDiminishingStock _
				 AndAlso ProductDetails.IsValid _
				 AndAlso ProductDetails.Active _
				 AndAlso target.SourceLocationDetails.IsValid _
				 AndAlso (Not ProductDetails.AllowNegativeStock OrElse WarnOnNegativeStockMovement) _
				 AndAlso Math.Round(_Quantity * .UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero) > 0D _
				 AndAlso StockOnHand - .GetStockUsedForLocation(target.SourceLocation, ProductDetails.Id) - Math.Round(_Quantity * .UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero) < 0D Then

					' Negative stock that is allowed only produces a warning, while negative stock
					' that is not allowed is an error.
					If ProductDetails.AllowNegativeStock AndAlso WarnOnNegativeStockMovement Then
						e.Severity = RuleSeverity.Warning
						e.Description = String.Format("Stock will go into negative ({0} available)", StockOnHand)
					Else
						e.Severity = RuleSeverity.Error
						e.Description = String.Format("Stock will go into negative and is not allowed ({0} available).", StockOnHand)
					End If

					Return False

				End If
			End With

			Return True
		End Function

#End Region

#Region " Constructors "

		Protected Sub New()  'prevents direct creation
		End Sub

#End Region

#Region " Data Access "

#Region " Creation "

		Protected Friend Shared Function GetObject(edr As ExtendedSafeDataReader) As ManufactureReturnLine
			Return DataPortal.FetchChild(Of ManufactureReturnLine)(edr)
		End Function

		Protected Friend Shared Function NewObject() As ManufactureReturnLine
			Return DataPortal.CreateChild(Of ManufactureReturnLine)()
		End Function

		''' <summary>
		''' Each new line gets an id from GetNextId and a quantity of 1. Its extended properties
		''' start with key 0 until the line is saved.
		''' </summary>
		Private Sub Child_Create()
			LoadProperty(_IdProperty, GetNextId())
			LoadProperty(_QuantityProperty, 1)
			LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(GetType(ManufactureReturnLine).Name, 0))
			MyBase.Child_Create()
		End Sub

		Private Sub Child_Fetch(edr As ExtendedSafeDataReader)
			With edr
				LoadProperty(_IdProperty, .GetInteger("ManufactureReturnLineId"))
				LoadProperty(_AssemblyProperty, .GetInteger("AssemblyId"))
				LoadProperty(_DescriptionProperty, .GetString("Description"))
				LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
				LoadProperty(_UnitOfMeasureFactorProperty, .GetDecimal("UnitOfMeasureFactor"))
				LoadProperty(_QuantityProperty, .GetDecimal("Quantity"))
				LoadProperty(_MaterialBaseQuantityProperty, .GetDecimal("MaterialBaseQuantity"))
				LoadProperty(_QuantityIssuedProperty, .GetDecimal("QuantityIssued"))
				LoadProperty(_QuantityOrderedProperty, .GetDecimal("QuantityOrdered"))
				LoadProperty(_QuantityReturnedProperty, .GetDecimal("QuantityReturned"))
				LoadProperty(_UnitCostProperty, .GetDecimal("TotalCost").SafeDivide(Quantity))		'cost in this line is stored as total, so we are converting it to unit here based on quantity that was fetched above
				LoadProperty(_NotesProperty, .GetString("Notes"))
				LoadProperty(_SourceLocationProperty, .GetInteger("FromLocationId"))
				LoadProperty(_DestinationLocationProperty, .GetInteger("ToLocationId"))
				' Product comes from the assembly details, so it must be loaded after AssemblyId
				' above.
				LoadProperty(_ProductProperty, AssemblyDetails.ProductId)
				LoadProperty(_SourceOrderIdProperty, .GetInteger("SourceOrderId"))
				LoadProperty(_SourceOrderLineIdProperty, .GetInteger("SourceOrderLineId"))
				' Extended properties are keyed by the Id fetched at the top of this method.
				LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(GetType(ManufactureReturnLine).Name, Id))
			End With
		End Sub

#End Region

#Region " Insert/Update "

		''' <summary>
		''' Insert and update both go through the same merge procedure.
		''' </summary>
		Private Sub Child_Insert(parent As ManufactureReturn, IsPosted As Boolean)
			OnInsertUpdate(parent, IsPosted)
		End Sub

		Private Sub Child_Update(parent As ManufactureReturn, IsPosted As Boolean)
			OnInsertUpdate(parent, IsPosted)
		End Sub

#End Region

#Region " Delete "

		''' <summary>
		''' Removes the saved row by its Id with a single stored procedure call.
		''' </summary>
		Private Sub Child_DeleteSelf(parent As ManufactureReturn, IsPosted As Boolean)
			Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
				Using cmd As SqlCommand = ctx.Connection.CreateCommand
					cmd.CommandType = CommandType.StoredProcedure
					cmd.CommandText = "[ic].[deleteManufactureReturnLine]"

					With cmd.Parameters
						.AddWithValue("@ManufactureReturnLineId", Id)

						cmd.ExecuteNonQuery()
					End With
				End Using
			End Using
		End Sub

#End Region

		''' <summary>
		''' Lines with no assembly are skipped and never written. Tracking preparation runs inside
		''' the connection scope that the merge also uses.
		''' </summary>
		Private Sub OnInsertUpdate(parent As ManufactureReturn, IsPosted As Boolean)
			If Assembly = 0 Then Return

			Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
				OnBeforeInsertUpdate(IsPosted)

				Using cmd As SqlCommand = ctx.Connection.CreateCommand
					cmd.CommandType = CommandType.StoredProcedure
					cmd.CommandText = "[ic].[mergeManufactureReturnLine]"

					With cmd.Parameters
						' The procedure returns the database id through this InputOutput
						' parameter. For an existing line it returns the same id.
						Dim Id As SqlParameter = .AddWithValue("@ManufactureReturnLineId", Me.Id)
						Id.Direction = ParameterDirection.InputOutput

						.AddWithValue("@ManufactureReturnId", parent.Id)
						.AddWithValue("@AssemblyId", Me.Assembly)
						.AddWithValue("@LineNo", Me.LineNo)
						.AddWithValue("@Description", Me.Description)
						.AddWithValue("@FromLocationId", Me.SourceLocation)
						.AddWithValue("@ToLocationId", Me.DestinationLocation)
						.AddWithValue("@UnitOfMeasureId", Me.UnitOfMeasure)
						.AddWithValue("@UnitOfMeasureFactor", Me.UnitOfMeasureFactor)
						.AddWithValue("@Quantity", Me.Quantity)
						.AddWithValue("@BaseQuantity", Me.BaseQuantity)
						.AddWithValue("@MaterialBaseQuantity", Me.MaterialBaseQuantity)
						.AddWithValue("@SourceOrderId", Me.SourceOrderId)
						.AddWithValue("@SourceOrderLineId", Me.SourceOrderLineId)
						.AddWithValue("@UnitCost", Me.UnitCost)
						' The total is stored, and Child_Fetch turns it back into a unit cost by
						' dividing by the quantity.
						.AddWithValue("@TotalCost", Me.Total)
						.AddWithValue("@Notes", Me.Notes)
						.AddWithValue("@ApplicationKey", "<ApplicationKey>")

						cmd.ExecuteNonQuery()

						If IsNew Then
							' Materials still refer to the line's temporary id, so they are
							' remapped from the old Me.Id before the line takes the id from the
							' database.
							parent.Materials.UpdateLineId(Me.Id, Convert.ToInt32(Id.Value))
							LoadProperty(_IdProperty, Convert.ToInt32(Id.Value))
						End If

						'children
						FieldManager.UpdateChildren(Me, IsPosted)
					End With
				End Using
			End Using
		End Sub

#End Region

	End Class


	<Serializable>
	Public Class ManufactureReturnLineList
		Inherits CalvefenBusinessListBase(Of ManufactureReturnLineList, ManufactureReturnLine)
		Implements IManufactureTransactionLineList

#Region " Overrides "

		''' <summary>
		''' Materials linked to the removed line are cleared first, while its Id is still readable.
		''' </summary>
		Protected Overrides Sub RemoveItem(index As Integer)
			RootParent?.Materials.ClearMaterials(Me(index).Id)
			MyBase.RemoveItem(index)

			'Indicate changes which affect parent too when child is removed
			Me.ToList.ForEach(Sub(obj As ManufactureReturnLine)
								  If Not obj.IsDirty Then obj.MarkAsDirty()
							  End Sub)
		End Sub

		''' <summary>
		''' During Child_Fetch, list events are switched off, so loading rows does not mark lines
		''' dirty.
		''' </summary>
		Protected Overrides Sub InsertItem(index As Integer, item As ManufactureReturnLine)
			MyBase.InsertItem(index, item)

			'Indicates that some rules refresh may be necessary in the parent transaction after a line has been added by adding a new line in transaction.Lines
			If RaiseListChangedEvents Then Me.ToList.ForEach(Sub(obj As ManufactureReturnLine)
																  If Not obj.IsDirty Then obj.MarkAsDirty()
															  End Sub)
		End Sub

		''' <summary>
		''' Lines cannot be added through data binding once the root transaction has materials.
		''' </summary>
		Protected Overrides Function AddNewCore() As Object
			If Not RootParent.Materials.Any Then
				Dim child As ManufactureReturnLine = ManufactureReturnLine.NewObject()
				Me.Add(child)
				Return child
			Else
				Throw New NotSupportedException("Unable to add lines when materials already exist")
			End If
		End Function

		''' <summary>
		''' Returns True only when a removed line had already been saved, so that a database delete
		''' is pending. Deleted lines that were never saved are ignored.
		''' </summary>
		Protected Friend Function ContainsDeleted() As Boolean
			For Each obj As ManufactureReturnLine In DeletedList
				If Not obj.IsNew Then Return True
			Next
			Return False
		End Function

		''' <summary>
		''' When list events are suppressed, ItemAdded is raised here by hand so that listeners
		''' still see the new row. Line refresh rules then run on the new line.
		''' </summary>
		Public Function AddNew() As IManufactureTransactionLine Implements IManufactureTransactionLineList.AddNew
			Dim Child As ManufactureReturnLine = ManufactureReturnLine.NewObject()

			Add(Child)
			If Not RaiseListChangedEvents Then _
				OnListChanged(New ComponentModel.ListChangedEventArgs(ComponentModel.ListChangedType.ItemAdded, Count - 1))

			Child.RunLineValidationRefreshRules()

			Return Child
		End Function

#End Region

#Region " Constructors "

		Private Sub New()
		End Sub

#End Region

#Region " Data Access "

		Friend Shared Function NewList() As ManufactureReturnLineList
			Return DataPortal.CreateChild(Of ManufactureReturnLineList)()
		End Function

		Friend Shared Function GetList(edr As ExtendedSafeDataReader) As ManufactureReturnLineList
			Return DataPortal.FetchChild(Of ManufactureReturnLineList)(edr)
		End Function

		Private Sub Child_Fetch(edr As ExtendedSafeDataReader)
			' Events stay off while rows are read so that InsertItem skips its dirty-marking. They
			' are switched back on afterwards.
			RaiseListChangedEvents = False
			With edr
				While .Read()
					Add(ManufactureReturnLine.GetObject(edr))
				End While
			End With
			RaiseListChangedEvents = True
		End Sub

#End Region

#Region " Properties "

		''' <summary>
		''' The parent is cast to the transaction interface that supplies materials and the source
		''' transaction type.
		''' </summary>
		Public ReadOnly Property RootParent As IManufactureTransaction Implements IManufactureTransactionLineList.RootParent
			Get
				Return CType(Parent, IManufactureTransaction)
			End Get
		End Property

#End Region

	End Class

End Namespace
