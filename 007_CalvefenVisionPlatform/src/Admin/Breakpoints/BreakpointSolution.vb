' Represents the single editable breakpoint configuration, which holds the event list and the
' reference list as child collections. GetObject checks permissions and fetches both lists from
' one stored procedure whose two result sets are read in order. Saving goes through
' DataPortal_Update, which updates the children inside a transaction scope and then writes an edit
' entry to the application log. Creating or deleting the object is refused, and its Id is fixed at
' 1, which also serves as the lock id. A change inside a child is raised as a change of the
' matching list property.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Linq.Expressions

Namespace Admin.Breakpoints

    <Serializable()> _
    Public Class BreakpointSolution
        Inherits CalvefenGeneralBusinessBase(Of BreakpointSolution)
        Implements ILockableObject

#Region " Data Declarations "

        Private Shared ReadOnly _BreakpointEventsProperty As PropertyInfo(Of BreakpointSolutionEventList) = RegisterProperty(Of BreakpointSolutionEventList)(Function(c) c.BreakpointEvents)
        Private Shared ReadOnly _BreakpointReferencesProperty As PropertyInfo(Of BreakpointSolutionReferenceList) = RegisterProperty(Of BreakpointSolutionReferenceList)(Function(c) c.BreakpointReferences)

#End Region

#Region " Properties "

        Public Overrides ReadOnly Property Id As Integer
            Get
                ' This is a constant id: the same value is logged on save and returned as the lock
                ' id.
                Return 1
            End Get
        End Property

        ''' <summary>
        ''' used just to get a grid control to work
        ''' </summary>
        Public ReadOnly Property BreakpointEvents As BreakpointSolutionEventList
            Get
                Return GetProperty(_BreakpointEventsProperty)
            End Get
        End Property
        Public ReadOnly Property BreakpointReferences As BreakpointSolutionReferenceList
            Get
                Return GetProperty(_BreakpointReferencesProperty)
            End Get
        End Property

        Public ReadOnly Property ModuleNames As IEnumerable(Of String)
            Get
                Return BreakpointHelper.ModuleNames
            End Get
        End Property

        Public Function ModuleCategoryNames(ModuleName As String) As IEnumerable(Of String)
            Return BreakpointHelper.ModuleCategoryNames(ModuleName)
        End Function

        Public Function ModuleCategoryEvents(ModuleName As String, CategoryName As String) As IEnumerable(Of BreakpointSolutionEvent)
            ' Filters the loaded events by exact module and category name and sorts them by event
            ' name; no match gives an empty sequence. The query is deferred, so it reflects the
            ' list at the time it is enumerated.
            Return (From obj As BreakpointSolutionEvent In BreakpointEvents Where obj.ModuleName = ModuleName AndAlso obj.CategoryName = CategoryName Order By obj.EventName)
        End Function

#End Region

#Region " Event Handlers "

        Protected Overrides Sub OnChildChanged(e As Csla.Core.ChildChangedEventArgs)

            MyBase.OnChildChanged(e)

            ' An edit to a list or to any single item in it is raised as a change of the owning
            ' list property, so bindings on BreakpointEvents or BreakpointReferences see it.
            If TypeOf e.ChildObject Is BreakpointSolutionEventList OrElse TypeOf e.ChildObject Is BreakpointSolutionEvent Then PropertyHasChanged(_BreakpointEventsProperty.Name)

            If TypeOf e.ChildObject Is BreakpointSolutionReferenceList OrElse TypeOf e.ChildObject Is BreakpointSolutionReference Then PropertyHasChanged(_BreakpointReferencesProperty.Name)

        End Sub

#End Region

#Region " Factory Methods "

        Public Shared Function GetObject() As BreakpointSolution

            ' Fetching is refused only when the user can neither edit nor access; either
            ' permission is enough.
            If Not CanEdit() AndAlso Not CanAccess() Then Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Edit", GetType(BreakpointSolution).Name))

            Return DataPortal.Fetch(Of BreakpointSolution)

        End Function

        ''' <summary>
        ''' With IEditableObject disabled, the BeginEdit, CancelEdit and EndEdit calls that data
        ''' binding makes have no effect on this object.
        ''' </summary>
        Private Sub New()
            ' Prevent direct creation of objects
            DisableIEditableObject = True
        End Sub

#End Region

#Region " Synchronised "

        Protected Overrides Sub DataPortal_Create()
            ' Only fetching is supported; the data portal cannot create a new instance.
            Throw New InvalidOperationException("Cannot create new instances of the breakpoint solution")
        End Sub

        Private Sub DataPortal_Fetch()

            ' Fetch data
            Using context = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using command = context.Connection.CreateCommand

                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "[admin].[getBreakpointSolution]"
                    Using reader As New ExtendedSafeDataReader(command.ExecuteReader)

                        ' The stored procedure must return events first and references second.
                        ' NextResult moves the same reader on to the second result set, so
                        ' reversing the order would load each list from the wrong rows.
                        LoadProperty(_BreakpointEventsProperty, BreakpointSolutionEventList.GetList(reader))
                        reader.NextResult()
                        LoadProperty(_BreakpointReferencesProperty, BreakpointSolutionReferenceList.GetList(reader))

                    End Using

                End Using

            End Using

        End Sub

        ''' <summary>
        ''' The child updates run inside a TransactionScope, so they share one transaction.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)> _
        Protected Overrides Sub DataPortal_Update()

            DoInsertUpdate()

        End Sub

        Private Sub Child_DeleteSelf()
            ' Deleting the solution as a child is always refused.
            Throw New InvalidOperationException("Cannot delete an instance of the breakpoint solution")
        End Sub

        Private Sub DoInsertUpdate()

            'save children
            Using context = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                ' UpdateChildren saves both child lists, and the log entry is written only if none
                ' of the child updates threw.
                FieldManager.UpdateChildren()

                ApplicationLog.WriteEntry(Id, Me.GetType, Enumerations.ApplicationLogAction.Edit)

            End Using

        End Sub


#End Region

#Region " Security "

        ''' <summary>
        ''' The lock description and id are fixed values, so every lock on breakpoints targets the
        ''' same object.
        ''' </summary>
        Private ReadOnly Property Description As String Implements ILockableObject.Description
            Get
                Return "Breakpoints"
            End Get
        End Property
        Private ReadOnly Property Id_ILock As Integer Implements ILockableObject.Id
            Get
                Return Me.Id
            End Get
        End Property

#End Region

    End Class

End Namespace
