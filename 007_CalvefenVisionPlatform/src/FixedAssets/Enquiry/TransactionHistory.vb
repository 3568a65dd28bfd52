' Holds the filter settings for viewing one fixed asset's transaction history and loads the
' matching lines on demand. A fetch records the asset id, sets the period choice to the current
' period and runs the rules on that choice, then clears any cached lines. LineList reloads lazily
' from Id, StartDate, EndDate and IsCompanyBook the next time it is read. Once loaded, the lines
' stay cached through filter changes until InvalidateData is called, so code that changes the
' dates must invalidate before reading LineList again. StartDate and EndDate can be written only
' while PeriodChoice is Custom.
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Enquiry
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Csla

Namespace FixedAssets.Enquiry

    <Serializable()> _
    Public Class TransactionHistory
        Inherits CalvefenBusinessBase(Of TransactionHistory)
        Implements IInvalidateViewData
        Implements IDateRange

#Region " Business Methods "
        ''' <summary>
        ''' Loaded from the id given to either fetch, and passed on as the asset id to
        ''' TransactionLineInfoList.GetList.
        ''' </summary>
        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c As TransactionHistory) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return CInt(GetProperty(_IdProperty))
            End Get
        End Property

#Region " Filter Properties "

        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c As TransactionHistory) c.StartDate)
        Public Property StartDate() As Date Implements IDateRange.StartDate
            Get
                Return CDate(GetProperty(_StartDateProperty))
            End Get
            Set(ByVal Value As Date)
                SetProperty(_StartDateProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c As TransactionHistory) c.EndDate)
        Public Property EndDate() As Date Implements IDateRange.EndDate
            Get
                Return CDate(GetProperty(_EndDateProperty))
            End Get
            Set(ByVal Value As Date)
                SetProperty(_EndDateProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _PeriodChoiceProperty As PropertyInfo(Of FinancialPeriodAndDateChoice) = RegisterProperty(Of FinancialPeriodAndDateChoice)(Function(c As TransactionHistory) c.PeriodChoice)
        Public Property PeriodChoice() As FinancialPeriodAndDateChoice Implements IDateRange.PeriodChoice
            Get
                Return CType(GetProperty(_PeriodChoiceProperty), FinancialPeriodAndDateChoice)
            End Get
            Set(ByVal Value As FinancialPeriodAndDateChoice)
                SetProperty(_PeriodChoiceProperty, Value)
            End Set
        End Property

#End Region

#Region " Include Properties "
        'these property will include or exclude different components in the output
        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of TransactionLineInfoList) = RegisterProperty(Of TransactionLineInfoList)(Function(c As TransactionHistory) c.LineList)
        Public ReadOnly Property LineList() As TransactionLineInfoList
            Get
                ' ReadProperty tests for an empty cache without the authorization check that
                ' GetProperty applies; the list is built from the filter values current at this
                ' first read and kept until InvalidateData clears it.
                If ReadProperty(_LineListProperty) Is Nothing Then
                    'Shared method will respond to base class and share expertise on how to load the list
                    LoadProperty(_LineListProperty, TransactionLineInfoList.GetList(Me.Id, Me.StartDate, Me.EndDate, Me.IsCompanyBook))
                End If
                Return GetProperty(_LineListProperty)
            End Get
        End Property

        Private Shared ReadOnly _IsCompanyBookProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c As TransactionHistory) c.IsCompanyBook)
        Public Property IsCompanyBook() As Boolean
            Get
                Return (GetProperty(_IsCompanyBookProperty))
            End Get
            Set(ByVal Value As Boolean)
                SetProperty(_IsCompanyBookProperty, Value)
            End Set
        End Property
#End Region
#End Region

#Region " Factory Methods "

        Private Sub New()
            ' Every new instance starts on the company book; the FixedAssetCriteria fetch then
            ' overwrites the flag, while the single-id fetch keeps it.
            Me.IsCompanyBook = True
        End Sub

        ''' <summary>
        ''' The company book view of the asset's transactions.
        ''' </summary>
        Public Shared Function GetObject(ByVal id As Integer) As TransactionHistory
            ' Either edit or access permission is enough here; the message names Edit whichever
            ' one is missing.
            If Not CanEdit() AndAlso Not CanAccess() Then
                Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Edit", GetType(TransactionHistory).Name))
            End If
            Return DataPortal.Fetch(Of TransactionHistory)(New SingleCriteria(Of TransactionHistory, Integer)(id))
        End Function

        Public Shared Function GetObject(ByVal id As Integer, ByVal NotCompanyBookViewer As Boolean) As TransactionHistory
            ' An id of zero or less means a new object, which needs add permission and goes
            ' through DataPortal.Create instead of a fetch.
            If id <= 0 Then
                If Not CanAdd() Then
                    Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Add", GetType(TransactionHistory).Name))
                End If
                Return DataPortal.Create(Of TransactionHistory)()
            Else
                If Not CanEdit() AndAlso Not CanAccess() Then
                    Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Edit", GetType(TransactionHistory).Name))
                End If
                Return DataPortal.Fetch(Of TransactionHistory)(New FixedAssetCriteria(id, NotCompanyBookViewer))
            End If

        End Function

#End Region

#Region " Validation "

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            With ValidationRules
                ' The shared rule set ties StartDate, EndDate and PeriodChoice together, and
                ' UpdatePeriodChoice is passed to it as the handler it uses.
                Validation.CommonRules.AddFinancialDateRangeRules(Of TransactionHistory)(ValidationRules, _StartDateProperty, _EndDateProperty, _PeriodChoiceProperty, AddressOf UpdatePeriodChoice)
            End With
        End Sub

        Private Shared Function UpdatePeriodChoice(ByVal target As TransactionHistory, ByVal e As RuleArgs) As Boolean
            ' BypassPropertyChecks lets the shared handler set properties without the per-property
            ' checks; this matters because CanWriteProperty refuses StartDate and EndDate unless
            ' PeriodChoice is Custom.
            Using (target.BypassPropertyChecks)
                Return Validation.CommonRules.FinancialPeriodAndDateChoiceChange(target, e)
            End Using
        End Function

        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            ' For example, with PeriodChoice at CurrentPeriod, a request to write StartDate
            ' returns False here, so the dates are read-only to callers; once Custom is chosen,
            ' the base class decides.
            If propertyName = _StartDateProperty.Name OrElse propertyName = _EndDateProperty.Name Then
                If PeriodChoice <> FinancialPeriodAndDateChoice.Custom Then Return False
            End If
            Return MyBase.CanWriteProperty(propertyName)
        End Function

        Public Sub InvalidateData() Implements IInvalidateViewData.InvalidateData
            ' Loading Nothing empties the cache without running rules or marking the object dirty,
            ' so the next LineList read queries again.
            LoadProperty(_LineListProperty, CType(Nothing, TransactionLineInfoList))
        End Sub
#End Region

#Region " Data Access - Retrieval "

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of TransactionHistory, Integer))

            LoadProperty(_IdProperty, criteria.Value)
            ' LoadProperty sets the choice without running rules, so CheckRules runs the rules on
            ' PeriodChoice explicitly; they run before InvalidateData so that any lines loaded
            ' later use the resulting dates.
            Me.LoadProperty(_PeriodChoiceProperty, FinancialPeriodAndDateChoice.CurrentPeriod)
            Me.ValidationRules.CheckRules(_PeriodChoiceProperty.Name)
            InvalidateData()

        End Sub

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As FixedAssetCriteria)

            LoadProperty(_IdProperty, criteria.FixedAssetId)
            LoadProperty(_PeriodChoiceProperty, FinancialPeriodAndDateChoice.CurrentPeriod)
            ' Unlike the single-id fetch, this fetch also takes the book flag from the criteria.
            LoadProperty(_IsCompanyBookProperty, criteria.IsCompanyBook)
            Me.ValidationRules.CheckRules(_PeriodChoiceProperty.Name)
            InvalidateData()

        End Sub

        ''' <summary>
        ''' Serializable so the data portal can carry the asset id and the book flag to the fetch,
        ''' wherever it runs.
        ''' </summary>
        <Serializable()> _
        Private Class FixedAssetCriteria
            Inherits CriteriaBase

            Private _fixedAssetId As Integer
            Private _IsCompanyBook As Boolean

            Public ReadOnly Property FixedAssetId() As Integer
                Get
                    Return _fixedAssetId
                End Get
            End Property


            Public ReadOnly Property IsCompanyBook() As Boolean
                Get
                    Return _IsCompanyBook
                End Get
            End Property

            Public Sub New(ByVal FixedAssetId As Integer, Optional ByVal NotCompanyBook As Boolean = True)
                Me._fixedAssetId = FixedAssetId

                Me._IsCompanyBook = IsCompanyBook

            End Sub

        End Class
#End Region

    End Class
End Namespace
