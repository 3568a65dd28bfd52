Imports Csla
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Core.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Data


Namespace Creditors.Transaction

''' <summary>
''' One batch of invoices to block or unblock, saved as a whole. It is always created, never fetched
''' or deleted.
''' </summary>
<Serializable()> _
Public Class BlockInvoice
	Inherits CalvefenGeneralBusinessBase(Of BlockInvoice)
	Implements ILockableObject


#Region "   Properties   "
	Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

	''' <summary>
	''' Main Object Id.
	''' </summary>
	Public Overrides ReadOnly Property Id() As Integer
		Get
			' Every instance has Id 1 and lock Id 1, so all block and unblock batches share the
			' same identity.
			Return 1
		End Get
	End Property

	Private Shared ReadOnly _UnblockInvoicesModeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.UnblockInvoicesMode)

	''' <summary>
	''' If True unblock invoices, else block invoices.
	''' </summary>
	Public Property UnblockInvoicesMode() As Boolean
		Get
			Return GetProperty(_UnblockInvoicesModeProperty)
		End Get
		Set(value As Boolean)
			SetProperty(_UnblockInvoicesModeProperty, value)
			' Switching mode alone never makes the batch dirty. Whether it can be saved depends
			' only on changed lines.
			MarkClean()
		End Set
	End Property


	Private Shared ReadOnly _LinesProperty As PropertyInfo(Of BlockInvoiceLineList) = RegisterProperty(Of BlockInvoiceLineList)(Function(c) c.Lines)

	''' <summary>
	''' Gets the BlockInvoiceLinesList.
	''' </summary>
	Public ReadOnly Property Lines() As BlockInvoiceLineList
		Get
			Return GetProperty(_LinesProperty)
		End Get
	End Property

	''' <inheritdoc ></inheritdoc>
	Protected Overrides Sub OnChildChanged(e As Csla.Core.ChildChangedEventArgs)
		MyBase.OnChildChanged(e)

	End Sub

	''' <summary>
	''' See if the parent object is savable according to its own rules,
	''' and if any of its child collections are dirty.
	''' </summary>
	''' <remarks></remarks>
	Public Overrides ReadOnly Property IsSavable() As Boolean
		Get
			If MyBase.IsSavable Then

				' Savable only when at least one line's payment state differs from its original.
				' No lines gives False.
				Return (From obj In Lines
						Where obj.BlockInvoicePayment <> obj.OriginalBlockInvoicePayment).Any()

			End If
			Return False
		End Get
	End Property

	Protected Overrides Sub OnBeforeClone()
		MyBase.OnBeforeClone()

		' Before any clone, including the one taken for saving, unchanged lines are removed from
		' this instance's Lines. The copy then carries only changed lines.
		Lines.RemoveUnchangedLines()
	End Sub


#End Region

#Region "   Factory Methods   "
	''' <summary>
	''' Shared factory method to create a new object.
	''' </summary>
	''' <param name="unBlockMode">Un Block/Block mode.</param>
	''' <returns>BlockInvoice object</returns>
	Public Shared Function NewObject(unBlockMode As Boolean, Optional supplierid As Integer = 0) As BlockInvoice
		Return DataPortal.Create(Of BlockInvoice)(New BlockInvoiceCriteria(unBlockMode, supplierid))
	End Function

	''' <summary>
	''' Disable the ability to create a instance dynamically through the base class.
	''' </summary>
	''' <remarks></remarks>
	Private Sub New()
		' Turns off CSLA's IEditableObject handling, so binding edit and cancel calls do not
		' snapshot or roll back this object.
		DisableIEditableObject = True
	End Sub
#End Region

#Region " Criteria "

	<Serializable()> _
	Protected Friend Class BlockInvoiceCriteria
		Inherits CriteriaBase

#Region "   Properties    "
		Private _unBlockMode As Boolean
		Public ReadOnly Property UnblockMode() As Boolean
			Get
				Return _unBlockMode
			End Get
		End Property

		Private _supplier As Integer
		Public ReadOnly Property Supplier() As Integer
			Get
				Return _supplier
			End Get
		End Property

#End Region

#Region " Constructor "

		Public Sub New(ByVal unBlockModeIn As Boolean, ByVal supplierIn As Integer)
			_unBlockMode = unBlockModeIn
			_supplier = supplierIn
		End Sub

#End Region

	End Class

#End Region

#Region "   Base Data Access   "
	''' <summary>
	''' Creates a new object with default values.
	''' </summary>
	Protected Sub DataPortal_Create(criteria As BlockInvoiceCriteria)
		LoadProperty(_UnblockInvoicesModeProperty, criteria.UnblockMode)

		' The lines are chosen by the mode and the supplier passed in.
		LoadProperty(_LinesProperty, BlockInvoiceLineList.GetList(criteria.UnblockMode, criteria.Supplier))

		MyBase.DataPortal_Create()

		' Marked old so that Save goes through DataPortal_Update, not DataPortal_Insert.
		MarkOld()
	End Sub

	''' <summary>
	''' Not used.
	''' </summary>
	Private Overloads Sub DataPortal_Fetch(criteria As SingleCriteria(Of BlockInvoice, Integer))
		' Fetch and Delete always throw. NewObject is the only way to get an instance.
		Throw New NotImplementedException("'Fetch' is not a valid implementation of BlockInvoice")
	End Sub

	''' <summary>
	''' Performs insert of new record.
	''' </summary>
	''' <remarks></remarks>
	<Transactional(TransactionalTypes.TransactionScope, 300)> _
	Protected Overrides Sub DataPortal_Insert()
		' Save the children.
		FieldManager.UpdateChildren()
	End Sub

	''' <summary>
	''' Updates existing record.
	''' </summary>
	''' <remarks></remarks>
	<Transactional(TransactionalTypes.TransactionScope)> _
	Protected Overrides Sub DataPortal_Update()
		' Save the children.
		FieldManager.UpdateChildren()
	End Sub

	''' <summary>
	''' Not used.
	''' </summary>
	<Transactional(TransactionalTypes.TransactionScope)> _
	Private Overloads Sub DataPortal_Delete(criteria As SingleCriteria(Of BlockInvoice, Integer))
		Throw New NotImplementedException("'Delete' is not a valid implementation of BlockInvoice")
	End Sub

#End Region

#Region "   Interfaces   "

#Region "   ILockableObject   "

	Private ReadOnly Property ILockableObjectDescription() As String Implements ILockableObject.Description
		Get
			Return "Block Invoice Processing"
		End Get
	End Property

	Private ReadOnly Property ILockableObjectId() As Integer Implements ILockableObject.Id
		Get
			Return 1
		End Get
	End Property

#End Region

#End Region

End Class
End Namespace
