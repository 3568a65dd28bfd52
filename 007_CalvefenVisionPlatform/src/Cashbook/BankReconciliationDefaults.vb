' Holds the company-wide bank reconciliation options as one editable root object whose only
' content is the per-account grouping list. Fetching does no database work. The grouping list is
' read lazily the first time BankReconciliationGroupingList is accessed. Saving pushes changes
' down to that list through the field manager. Creating and deleting both throw, so the object can
' only be fetched and saved.
Imports Csla
Imports Calvefen.Vision.Platform.Core

Namespace Cashbook

  ''' <summary>
  ''' Represents the seriailzation and deserialisation of bank reconciliation options in the vision database.
  ''' </summary>
  <Serializable()> _
  Public Class BankReconciliationDefaults
    Inherits CalvefenBusinessBase(Of BankReconciliationDefaults)
    Implements ILockableObject

#Region "Business Properties"

    Private Shared ReadOnly _BankReconciliationGroupingListProperty As PropertyInfo(Of BankReconciliationGroupingList) = RegisterProperty(Of BankReconciliationGroupingList)(Function(c) c.BankReconciliationGroupingList)

    ''' <summary>
    ''' Fixed at 1, so every instance has the same identity and the lock taken through
    ''' ILockableObject.Id always targets that one value.
    ''' </summary>
    Public Overrides ReadOnly Property Id As Integer
      Get
        Return 1
      End Get
    End Property

    Public ReadOnly Property BankReconciliationGroupingList() As BankReconciliationGroupingList
      Get
        ' The list is loaded on the first read only. Later reads return the same list, so pending
        ' edits to it are kept until the object is saved.
        If Not FieldManager.FieldExists(_BankReconciliationGroupingListProperty) Then
          LoadProperty(_BankReconciliationGroupingListProperty, BankReconciliationGroupingList.GetList)
        End If
        Return GetProperty(_BankReconciliationGroupingListProperty)
      End Get
    End Property

#End Region

#Region "Business Rules"

    Protected Overrides Sub AddBusinessRules()

      MyBase.AddBusinessRules()

    End Sub

#End Region

#Region "Factory Methods"

    Private Sub New()

      ' require use of factory methods
      DisableIEditableObject = True

    End Sub

    Public Shared Function GetObject() As BankReconciliationDefaults

      ' Throws only when the user can neither edit nor access the object, so either permission
      ' alone is enough to fetch it.
      If Not CanEdit() AndAlso Not CanAccess() Then
        Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Edit", GetType(Defaults).Name))
      End If

      Return DataPortal.Fetch(Of BankReconciliationDefaults)()

    End Function

    Protected Overrides Sub DataPortal_Create()

      Throw New NotImplementedException("Cannot create this object")

    End Sub

    ''' <summary>
    ''' Does nothing; the grouping list is loaded later by the property getter.
    ''' </summary>
    Private Sub DataPortal_Fetch()

    End Sub

#End Region

#Region "Save / Delete"

    <Transactional(TransactionalTypes.TransactionScope)> _
    Protected Overrides Sub DataPortal_Insert()

      DoInsertUpdate()

    End Sub

    <Transactional(TransactionalTypes.TransactionScope)> _
    Protected Overrides Sub DataPortal_Update()

      DoInsertUpdate()

    End Sub

    <Transactional(TransactionalTypes.TransactionScope)> _
    Private Sub DataPortal_Delete()

      Throw New System.NotSupportedException("Cannot delete bank reconciliation options")

    End Sub

    ''' <summary>
    ''' Only child fields that exist are saved, so if the grouping list was never read there is
    ''' nothing to update.
    ''' </summary>
    Private Sub DoInsertUpdate()

      FieldManager.UpdateChildren(Me)

    End Sub

#End Region

#Region "ILockableObject Implementation"

    Private ReadOnly Property Description() As String Implements ILockableObject.Description
      Get
        Return "Bank Reconciliation Options"
      End Get
    End Property

    Private ReadOnly Property LockId() As Integer Implements ILockableObject.Id
      Get
        Return Me.Id
      End Get
    End Property

#End Region

  End Class

End Namespace
