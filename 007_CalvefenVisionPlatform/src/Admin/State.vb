' Holds a user's id and touch-mode flag and, on request, the list of that user's saved states.
' Create takes the id from the current principal and Fetch takes it from the criteria.
' GetUserStates then loads the UserStateList for that id and the current TouchMode, and a save
' passes changes to that list inside a transaction.
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core.Data
Namespace Admin

  <Serializable()> _
  Public Class State
    Inherits CalvefenBusinessBase(Of State)

#Region " Business Methods "

#Region "Properties"


    Public Overrides ReadOnly Property Id() As Integer
      Get
        Return GetProperty(_IdProperty)
      End Get
    End Property
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

    Public ReadOnly Property UserStates() As UserStateList
      Get
        Return GetProperty(_UserStatesProperty)
      End Get
    End Property
    Private Shared ReadOnly _UserStatesProperty As PropertyInfo(Of UserStateList) = RegisterProperty(Of UserStateList)(Function(c) c.UserStates)

    Public Property TouchMode() As Boolean
      Get
        Return GetProperty(_TouchModeProperty)
      End Get
      Set(ByVal Value As Boolean)
        SetProperty(_TouchModeProperty, Value)
      End Set
    End Property
    Private Shared ReadOnly _TouchModeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.TouchMode)

#End Region

#End Region

#Region " Factory Methods "

    Private Sub New()

      DisableIEditableObject = True
    End Sub
#End Region

#Region " Data Access "

    <RunLocal()> _
    Private Overloads Sub DataPortal_Create()

      ' The id is the signed-in user's, read from the current principal.
      LoadProperty(_IdProperty, Security.Principal.CurrentPrincipal.UserId)

      MyBase.DataPortal_Create()

      ' MarkOld makes the new object count as existing, so a later save runs DataPortal_Update
      ' rather than DataPortal_Insert.
      MarkOld()

    End Sub

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of State, Integer))
      LoadProperty(_IdProperty, criteria.Value)

      MyBase.DataPortal_Create()

    End Sub

    ''' <summary>
    ''' Set TouchMode before calling, because the list is loaded for the current Id and TouchMode;
    ''' calling again replaces the list.
    ''' </summary>
    Public Sub GetUserStates()

      LoadProperty(_UserStatesProperty, UserStateList.GetList(Id, TouchMode))

    End Sub

    <Transactional(TransactionalTypes.TransactionScope)> _
    Private Sub DataPortal_Insert()
      DoInsertUpdate()
    End Sub

    <Transactional(TransactionalTypes.TransactionScope)> _
    Private Shadows Sub DataPortal_Update()
      DoInsertUpdate()
    End Sub

    ''' <summary>
    ''' Saves nothing of its own; UpdateChildren hands the save to the UserStates list, whose items
    ''' delete the rows flagged for deletion.
    ''' </summary>
    Friend Sub DoInsertUpdate()
      FieldManager.UpdateChildren(Me)
    End Sub

#End Region

  End Class

End Namespace
