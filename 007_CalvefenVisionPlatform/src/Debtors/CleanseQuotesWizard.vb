' Holds the filter and action settings of a wizard that selects sales quotes by date, quote state,
' quote status and customer-related filters, and builds the matching quote list. GetObject checks
' access and then goes through the data portal to DataPortal_Create, which seeds every setting
' with a default. The caller then edits the filter properties and calls BuildSourceList, which
' passes them to CleanseQuotesInfoList.GetList and stores the result in Quotes. CanWriteProperty
' ties SetQuoteStatusTo to the SetQuoteStatus flag, so the target status is writable only while
' that flag is True.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Extensions
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Debtors

	<Serializable()> _
	Public Class CleanseQuotesWizard
		Inherits Core.CalvefenBusinessBase(Of CleanseQuotesWizard)

#Region " Business Properties & Methods "

#Region " Properties "

		''' <summary>
		''' Only DataPortal_Fetch loads Id, copying it from the criteria; DataPortal_Create leaves
		''' it at the integer default.
		''' </summary>
		Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
		Public Overrides ReadOnly Property Id As Integer
			Get
				Return GetProperty(_IdProperty)
			End Get
		End Property

        ''' <summary>
        ''' BuildSourceList sends this to GetList as its integer value, so Creation goes as 1 and
        ''' LastModified as 2.
        ''' </summary>
        Private Shared ReadOnly _DateTypeProperty As PropertyInfo(Of CleanseQuoteDateType) = RegisterProperty(Of CleanseQuoteDateType)(Function(c) c.DateType)
        Public Property DateType As CleanseQuoteDateType
            Get
                Return GetProperty(_DateTypeProperty)
            End Get
            Set(ByVal value As CleanseQuoteDateType)
                SetProperty(_DateTypeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' BuildSourceList passes this to GetList alongside DateType.
        ''' </summary>
        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.EndDate)
        Public Property EndDate As DateTime
            Get
                Return GetProperty(_EndDateProperty)
            End Get
            Set(ByVal value As DateTime)
                SetProperty(_EndDateProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Holds an enum's integer value as text rather than the enum itself, so
        ''' SalesQuoteState.Processed is stored as "1".
        ''' </summary>
        Private Shared ReadOnly _QuoteStateProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.QuoteState)
        <ReportRequired()>
        Public Property QuoteState As String
            Get
                Return GetProperty(_QuoteStateProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_QuoteStateProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Like QuoteState, this is the integer value of a SalesQuoteStatus written as a string.
        ''' </summary>
        Private Shared ReadOnly _QuoteStatusProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.QuoteStatus)
        <ReportRequired()>
        Public Property QuoteStatus As String
            Get
                Return GetProperty(_QuoteStatusProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_QuoteStatusProperty, value)
            End Set
        End Property
        
        ''' <summary>
        ''' CanWriteProperty reads this flag: while it is False, SetQuoteStatusTo reports as not
        ''' writable.
        ''' </summary>
        Private Shared ReadOnly _SetQuoteStatusProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.SetQuoteStatus)
        Public Property SetQuoteStatus() As Boolean
            Get
                Return GetProperty(_SetQuoteStatusProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_SetQuoteStatusProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Writable only while SetQuoteStatus is True; defaults to Rejected.
        ''' </summary>
        Private Shared ReadOnly _SetQuoteStatusToProperty As PropertyInfo(Of SalesQuoteStatus) = RegisterProperty(Of SalesQuoteStatus)(Function(c) c.SetQuoteStatusTo)
        Public Property SetQuoteStatusTo() As SalesQuoteStatus
            Get
                Return GetProperty(_SetQuoteStatusToProperty)
            End Get
            Set(ByVal value As SalesQuoteStatus)
                SetProperty(_SetQuoteStatusToProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _DeleteProcessedQuotesProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.DeleteProcessedQuotes)
        Public Property DeleteProcessedQuotes() As Boolean
            Get
                Return GetProperty(_DeleteProcessedQuotesProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_DeleteProcessedQuotesProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Each of the five filter strings is passed to GetList unchanged, and each starts as "-2"
        ''' after DataPortal_Create.
        ''' </summary>
        Private Shared ReadOnly _CustomersProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Customers)
        <ReportRequired()>
        Public Property Customers() As String
            Get
                Return GetProperty(_CustomersProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_CustomersProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _GroupsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Groups)
        <ReportRequired()>
        Public Property Groups() As String
            Get
                Return GetProperty(_GroupsProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_GroupsProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _IndustriesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Industries)
        <ReportRequired()>
        Public Property Industries() As String
            Get
                Return GetProperty(_IndustriesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_IndustriesProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _TerritoriesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Territories)
        <ReportRequired()>
        Public Property Territories() As String
            Get
                Return GetProperty(_TerritoriesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_TerritoriesProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _SortCodesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCodes)
        <ReportRequired()>
        Public Property SortCodes() As String
            Get
                Return GetProperty(_SortCodesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_SortCodesProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Callers can only read this list; BuildSourceList is the only code here that fills it,
        ''' and DataPortal_Create loads nothing into it.
        ''' </summary>
        Private Shared ReadOnly _QuotesProperty As PropertyInfo(Of CleanseQuotesInfoList) = RegisterProperty(Of CleanseQuotesInfoList)(Function(c) c.Quotes)
        Public ReadOnly Property Quotes As CleanseQuotesInfoList
            Get
                Return GetProperty(_QuotesProperty)
            End Get
        End Property


#End Region

#Region " Methods "

		''' <summary>
		''' Private, so instances come only through GetObject and the data portal.
		''' </summary>
		Private Sub New()
            ' Force Factory Methods
		End Sub

        ''' <summary>
        ''' Its integer values are what QuoteState stores as text.
        ''' </summary>
        Public Enum SalesQuoteState
            Saved = 0
            Processed = 1
        End Enum

#End Region

#End Region

#Region " Shared Factory Methods "

        Public Enum CleanseQuoteDateType
            Transaction = 0
            Creation = 1
            LastModified = 2
        End Enum

        Public Shared Function GetObject() As CleanseQuotesWizard
            ' Checks access before anything is created; on failure the exception message names the
            ' "Edit" action and this type.
            If Not Core.CalvefenGeneralBusinessBase(Of CleanseQuotesWizard).CanAccess() Then
                Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Edit", GetType(CleanseQuotesWizard).Name))
            End If
            ' The data portal runs DataPortal_Create below, so the returned object already carries
            ' the defaults.
            Return DataPortal.Create(Of CleanseQuotesWizard)()
        End Function

#End Region

#Region " Overrides "

		Protected Overrides Sub AddBusinessRules()
			MyBase.AddBusinessRules()

			With MyBase.ValidationRules
			End With
		End Sub

		''' <summary>
		''' SetQuoteStatusTo follows the SetQuoteStatus flag, and every other property defers to the
		''' base rules; a UI bound to this object will lock the target status when the flag is
		''' cleared.
		''' </summary>
		Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            If propertyName.Equals(_SetQuoteStatusToProperty.Name) Then
                Return Me.SetQuoteStatus
            ElseIf propertyName = _SetQuoteStatusToProperty.Name Then
                Return Me.SetQuoteStatus
            Else
                Return MyBase.CanWriteProperty(propertyName)
            End If
        End Function
#End Region

#Region " Data Access "

		''' <summary>
		''' Sets Id only; none of the filter settings are loaded here.
		''' </summary>
		Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of CleanseQuotesWizard, Integer))

			LoadProperty(_IdProperty, criteria.Value)

		End Sub

		Protected Overrides Sub DataPortal_Create()

			' Load default values here
            LoadProperty(_DateTypeProperty, CleanseQuoteDateType.Transaction)
            ' Takes the current local date and time, including the time of day.
            LoadProperty(_EndDateProperty, DateTime.Now)
            ' Stored as text: CInt(SalesQuoteState.Processed) gives 1, which is saved as "1".
            LoadProperty(_QuoteStateProperty, CInt(SalesQuoteState.Processed).ToString)
            LoadProperty(_QuoteStatusProperty, CInt(SalesQuoteStatus.Pending).ToString)
            LoadProperty(_SetQuoteStatusProperty, True)
            LoadProperty(_SetQuoteStatusToProperty, SalesQuoteStatus.Rejected)
            LoadProperty(_DeleteProcessedQuotesProperty, False)
            ' These are raw strings, so any other default must also be written as the text GetList
            ' expects.
            LoadProperty(_CustomersProperty, "-2")
            LoadProperty(_GroupsProperty, "-2")
            LoadProperty(_IndustriesProperty, "-2")
            LoadProperty(_TerritoriesProperty, "-2")
            LoadProperty(_SortCodesProperty, "-2")

            ' Runs after the defaults are loaded, so anything the base does at this point sees
            ' them.
            MyBase.DataPortal_Create()
		End Sub

#End Region

        ''' <summary>
        ''' Each call queries again with the current settings and replaces the previous Quotes list.
        ''' The argument order does not follow the property declarations: SortCodes comes before
        ''' Territories and Industries.
        ''' </summary>
        Public Sub BuildSourceList()
            SetProperty(_QuotesProperty, CleanseQuotesInfoList.GetList(Me.Customers, Me.Groups, Me.SortCodes, Me.Territories, Me.Industries, CInt(Me.DateType), Me.EndDate, Me.QuoteState, Me.QuoteStatus))
        End Sub

	End Class

End Namespace
