' Drives standing journal processing as a root object that holds a transaction date and a schedule
' filter, from which RefreshSourceList loads the journals to process. Changing the date, the
' schedules or any other property clears that list, so callers must refresh it after editing the
' filters. Edits inside the list are reported as a SourceList change instead, which keeps the
' list. The object is created rather than fetched through GetObject, and it exposes the same lock
' id for every instance.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Validation

Namespace GeneralLedger.Transaction

    <Serializable()>
    Public Class StandingJournalWizard
        Inherits CalvefenGeneralBusinessBase(Of StandingJournalWizard)
        Implements ILockableObject


#Region " Properties & Methods "

#Region " Business "

#Region " Id Property "

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' Gets the Id.
        ''' </summary>
        ''' <value>The Id.</value>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(Of Integer)(_IdProperty)
            End Get
        End Property

#End Region

#Region " Transaction Date Property "

        Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.TransactionDate)
        ''' <summary>
        ''' Gets/sets the TransactionDate.
        ''' </summary>
        ''' <value>The TransactionDate.</value>
        <Required()>
        Public Property TransactionDate() As Date
            Get
                Return GetProperty(Of Date)(_TransactionDateProperty)
            End Get
            Set(ByVal value As Date)
                SetProperty(Of Date)(_TransactionDateProperty, value)
            End Set
        End Property

#End Region

#Region " Schedules Property "

        Private Shared ReadOnly _SchedulesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Schedules)
        ''' <summary>
        ''' Gets/sets the Schedules.
        ''' </summary>
        ''' <value>The Schedules.</value>
        <Required()>
        Public Property Schedules() As String
            Get
                Return GetProperty(Of String)(_SchedulesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(Of String)(_SchedulesProperty, value)
            End Set
        End Property

#End Region

#Region " SourceList Property "

        Private Shared ReadOnly _SourceListProperty As PropertyInfo(Of StandingJournalWizardInfoList) = RegisterProperty(Of StandingJournalWizardInfoList)(Function(c) c.SourceList)

        Public ReadOnly Property SourceList() As StandingJournalWizardInfoList
            Get
                Return GetProperty(Of StandingJournalWizardInfoList)(_SourceListProperty)
            End Get
        End Property

        ''' <summary>
        ''' Every property change other than SourceList's own sets SourceList to Nothing. That
        ''' SetProperty call reports SourceList's name, so the same check also keeps it from
        ''' clearing again.
        ''' </summary>
        Protected Overrides Sub OnPropertyChanged(propertyName As String)
            MyBase.OnPropertyChanged(propertyName)

            If Not propertyName.Equals(_SourceListProperty.Name) Then
                SetProperty(Of StandingJournalWizardInfoList)(_SourceListProperty, Nothing)
            End If

        End Sub

        ''' <summary>
        ''' Child edits are reported under SourceList's name, so the clearing rule in
        ''' OnPropertyChanged leaves the list in place.
        ''' </summary>
        Protected Overrides Sub OnChildChanged(e As Csla.Core.ChildChangedEventArgs)
            MyBase.OnChildChanged(e)

            ' updates to child lists may result in updates to the root's list of children
            If TypeOf e.ChildObject Is StandingJournalWizardInfoList OrElse
              TypeOf e.ChildObject Is StandingJournalWizardInfo Then
                PropertyHasChanged(_SourceListProperty.Name)
            End If

        End Sub

#End Region

#Region " Validation Rules "

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' Both rules check the transaction date; their conditions are defined in CommonRules.
            ValidationRules.AddRule(Of StandingJournalWizard)(AddressOf Validation.CommonRules.ValidTransactionDate, _TransactionDateProperty)
            ValidationRules.AddRule(Of StandingJournalWizard)(AddressOf Validation.CommonRules.ValidTurnoverYear, _TransactionDateProperty)
        End Sub

#End Region

#End Region

#End Region

#Region " Factory Methods "

        Private Sub New()
            ' Require use of factory methods
        End Sub

        <Obsolete("This function is obsolete use GetObject() instead.")>
        Public Shared Function NewObject() As StandingJournalWizard
            Return GetObject()
        End Function

        ''' <summary>
        ''' Access is checked before creation. On refusal the exception message reads "User not
        ''' authorised to Edit a StandingJournalWizard".
        ''' </summary>
        Public Shared Function GetObject() As StandingJournalWizard
            If CanAccess() Then
                Return DataPortal.Create(Of StandingJournalWizard)()
            Else
                Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Edit", GetType(StandingJournalWizard).Name))
            End If
        End Function

        Protected Overrides Sub DataPortal_Create()
            ' Starts with the user's system date and Schedules set to -2, so the Required rules
            ' are met at creation.
            LoadProperty(_TransactionDateProperty, Common.UserDefaultManager.GetManager.CM.SystemDate)
            LoadProperty(_SchedulesProperty, "-2")
            MyBase.DataPortal_Create()
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Refreshes the Source List property
        ''' </summary>
        Public Sub RefreshSourceList()
            ' Loads the list for the current date and schedules. Because it is set under its own
            ' name, OnPropertyChanged does not clear it.
            SetProperty(_SourceListProperty, StandingJournalWizardInfoList.GetList(TransactionDate, Schedules))
        End Sub

#End Region

#Region " Locking Support "

        Private ReadOnly Property Description As String Implements ILockableObject.Description
            Get
                Return "Standing Journal Processing"
            End Get
        End Property

        ''' <summary>
        ''' Returns the same value for every instance, so all wizards share a single lock key.
        ''' </summary>
        Private ReadOnly Property Id_Lockable As Integer Implements ILockableObject.Id
            Get
                Return 1 'must always be a valid non zero id in order for the locking mechanisme to work
            End Get
        End Property

#End Region

    End Class

End Namespace
