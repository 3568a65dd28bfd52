' Loads sales quotes for a quote-cleanse wizard so a user can choose which ones to include.
' CleanseQuotesInfoList.GetList packs the wizard filters into a private WizardCriteria and fetches
' through the CSLA child data portal. Its Child_Fetch runs [dr].[getQuotesToCleanse] and turns
' each row into a CleanseQuotesInfo via GetObject. Each quote is read-only apart from its Include
' flag, which starts as the opposite of SalesQuoteLocked. A locked quote carries a warning-level
' broken rule, and CanWriteProperty refuses any change to its Include flag.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions

Imports Csla
Imports Csla.Validation

Imports System.ComponentModel

Namespace Debtors

    ''' <summary>
    ''' A Cleanse Quotes for the Cleanse Wizard
    ''' </summary>
    <Serializable()> _
    Public Class CleanseQuotesInfo
        Inherits BusinessBase(Of CleanseQuotesInfo)

#Region "Business Methods"


#Region " Properties "

        ''' <summary>
        ''' Each managed property is registered from a lambda naming its public property.
        ''' Child_Fetch fills the values with LoadProperty, which bypasses authorization and rule
        ''' checks.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Private Shared ReadOnly _AccountNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountNumber)
        Private Shared ReadOnly _AccountNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountName)
        Private Shared ReadOnly _QuoteNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.QuoteNumber)
        Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.TransactionDate)
        Private Shared ReadOnly _QuoteStateProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.QuoteState)
        Private Shared ReadOnly _QuoteStatusProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.QuoteStatus)
        Private Shared ReadOnly _TotalProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Total)
        ''' <summary>
        ''' Include is the only managed property with a public setter.
        ''' </summary>
        Private Shared ReadOnly _IncludeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Include)
        Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
        Private Shared ReadOnly _CreatedOnProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.CreatedOn)
        Private Shared ReadOnly _CreatedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CreatedBy)
        Private Shared ReadOnly _ModifiedOnProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.ModifiedOn)
        Private Shared ReadOnly _ModifiedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ModifiedBy)
        Private Shared ReadOnly _GroupProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Group)
        Private Shared ReadOnly _IndustryProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Industry)
        Private Shared ReadOnly _TerritoryProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Territory)
        Private Shared ReadOnly _SortCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SortCode)
        ''' <summary>
        ''' SalesQuoteLocked drives three things: the initial Include value, the block on writing
        ''' Include, and the lock warning.
        ''' </summary>
        Private Shared ReadOnly _SalesQuoteLockedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.SalesQuoteLocked)

        Public ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Public ReadOnly Property AccountNumber() As String
            Get
                Return GetProperty(_AccountNumberProperty)
            End Get
        End Property


        Public ReadOnly Property AccountName() As String
            Get
                Return GetProperty(_AccountNameProperty)
            End Get
        End Property

        Public ReadOnly Property QuoteNumber() As String
            Get
                Return GetProperty(_QuoteNumberProperty)
            End Get
        End Property

        Public ReadOnly Property TransactionDate() As Date
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
        End Property

        Public ReadOnly Property QuoteState() As String
            Get
                Return GetProperty(_QuoteStateProperty)
            End Get
        End Property

        Public ReadOnly Property QuoteStatus() As String
            Get
                Return GetProperty(_QuoteStatusProperty)
            End Get
        End Property

        Public ReadOnly Property Total() As Decimal
            Get
                Return GetProperty(_TotalProperty)
            End Get
        End Property

        ''' <summary>
        ''' The setter goes through SetProperty, which consults CanWriteProperty. A locked quote
        ''' therefore rejects changes to Include.
        ''' </summary>
        Public Property Include() As Boolean
            Get
                Return GetProperty(_IncludeProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IncludeProperty, value)
            End Set
        End Property

        Public ReadOnly Property Reference() As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
        End Property

        Public ReadOnly Property CreatedOn() As Date
            Get
                Return GetProperty(_CreatedOnProperty)
            End Get
        End Property

        Public ReadOnly Property CreatedBy() As String
            Get
                Return GetProperty(_CreatedByProperty)
            End Get
        End Property

        Public ReadOnly Property ModifiedOn() As Date
            Get
                Return GetProperty(_ModifiedOnProperty)
            End Get
        End Property

        Public ReadOnly Property ModifiedBy() As String
            Get
                Return GetProperty(_ModifiedByProperty)
            End Get
        End Property

        Public ReadOnly Property Group() As Integer
            Get
                Return GetProperty(_GroupProperty)
            End Get
        End Property

        Public ReadOnly Property Industry() As Integer
            Get
                Return GetProperty(_IndustryProperty)
            End Get
        End Property

        Public ReadOnly Property Territory() As Integer
            Get
                Return GetProperty(_TerritoryProperty)
            End Get
        End Property

        Public ReadOnly Property SortCode() As Integer
            Get
                Return GetProperty(_SortCodeProperty)
            End Get
        End Property

        Public ReadOnly Property SalesQuoteLocked() As Boolean
            Get
                Return GetProperty(_SalesQuoteLockedProperty)
            End Get
        End Property

#End Region

#End Region

#Region "Factory Methods"

        ''' <summary>
        ''' Private, so instances come only from GetObject through the data portal.
        ''' </summary>
        Private Sub New()
            ' Prevent direct creation
        End Sub

        ''' <summary>
        ''' Wraps the reader so the child data portal calls Child_Fetch on the row the caller has
        ''' already read.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As CleanseQuotesInfo
            Return Csla.DataPortal.FetchChild(Of CleanseQuotesInfo)(New Object() {edr})
        End Function

#End Region

#Region "Data Access"

#Region " Common "

#End Region

#Region " Copy "

        ' Created as required

#End Region

#Region " Data Portal "

#End Region

#Region " Child Data Portal "

        ''' <summary>
        ''' Maps one row of [dr].[getQuotesToCleanse] onto the managed properties. Several
        ''' properties take columns under different names: Id comes from SalesQuoteId, AccountNumber
        ''' from Code, AccountName from Name, QuoteNumber from SalesQuoteNumber and ModifiedOn from
        ''' LastModifiedOn.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                LoadProperty(_IdProperty, .GetInteger("SalesQuoteId"))
                LoadProperty(_AccountNumberProperty, .GetString("Code"))
                LoadProperty(_AccountNameProperty, .GetString("Name"))
                LoadProperty(_QuoteNumberProperty, .GetString("SalesQuoteNumber"))
                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                LoadProperty(_QuoteStateProperty, .GetString("QuoteState"))
                LoadProperty(_QuoteStatusProperty, .GetString("QuoteStatus"))
                LoadProperty(_TotalProperty, .GetDecimal("Total"))
                LoadProperty(_ReferenceProperty, .GetString("Reference"))
                LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))
                LoadProperty(_CreatedByProperty, .GetString("CreatedBy"))
                LoadProperty(_ModifiedOnProperty, .GetDateTime("LastModifiedOn"))
                LoadProperty(_ModifiedByProperty, .GetString("LastModifiedBy"))
                LoadProperty(_GroupProperty, .GetInteger("GroupId"))
                LoadProperty(_IndustryProperty, .GetInteger("IndustryId"))
                LoadProperty(_TerritoryProperty, .GetInteger("TerritoryId"))
                LoadProperty(_SortCodeProperty, .GetInteger("SortCodeId"))
                LoadProperty(_SalesQuoteLockedProperty, .GetBoolean("SalesQuoteLocked"))
                ' Include defaults to the opposite of the lock flag. A locked quote starts
                ' excluded and, through CanWriteProperty, cannot be switched on. An unlocked quote
                ' starts included.
                If .GetBoolean("SalesQuoteLocked") Then
                    LoadProperty(_IncludeProperty, False)
                Else
                    LoadProperty(_IncludeProperty, True)
                End If
            End With

            ' LoadProperty does not trigger rules, so they are checked once here. Without this
            ' call the lock warning would not exist until some property changed.
            ValidationRules.CheckRules()

        End Sub

#End Region

#End Region

#Region "Business Rules"

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' The lock rule is tied to QuoteNumber, so its warning is reported under that
            ' property's name even though it depends on SalesQuoteLocked.
            ValidationRules.AddRule(AddressOf WarnOnLock, _QuoteNumberProperty)
        End Sub

        ''' <summary>
        ''' Returns False when the quote is locked, which records "Record is locked" as a broken
        ''' rule. It is raised at Warning severity, not Error.
        ''' </summary>
        Private Shared Function WarnOnLock(ByVal target As CleanseQuotesInfo, ByVal e As RuleArgs) As Boolean
            e.Description = "Record is locked"
            e.Severity = RuleSeverity.Warning
            Return Not (target.SalesQuoteLocked)
        End Function

#End Region

        ''' <summary>
        ''' Only Include is gated, and only when the quote is locked. Every other property name, and
        ''' Include on an unlocked quote, falls through to the base check.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

            If propertyName.Equals(_IncludeProperty.Name) Then
                If SalesQuoteLocked Then
                    Return False
                End If
            End If

            Return MyBase.CanWriteProperty(propertyName)
        End Function

#Region " Framework Overrides "

#End Region

    End Class

    ''' <summary>
    ''' Collection of Cleanse Quotes for the Cleanse Wizard
    ''' </summary>
    <Serializable()> _
    Public Class CleanseQuotesInfoList
        Inherits BusinessListBase(Of CleanseQuotesInfoList, CleanseQuotesInfo)

#Region "Business Methods"

#End Region

#Region " Criteria "

        ''' <summary>
        ''' Serializable carrier for the wizard filters passed to Child_Fetch. Each string filter is
        ''' sent to a table-valued parameter of the procedure.
        ''' </summary>
        <Serializable()> _
        Private Class WizardCriteria
            Inherits CriteriaBase

            Private _customers As String
            Public ReadOnly Property Customers() As String
                Get
                    Return _customers
                End Get
            End Property


            Private _groups As String
            Public ReadOnly Property Groups() As String
                Get
                    Return _groups
                End Get
            End Property

            Private _sortcodes As String
            Public ReadOnly Property SortCodes() As String
                Get
                    Return _sortcodes
                End Get
            End Property

            Private _territories As String
            Public ReadOnly Property Territories() As String
                Get
                    Return _territories
                End Get
            End Property

            Private _industries As String
            Public ReadOnly Property Industries() As String
                Get
                    Return _industries
                End Get
            End Property

            Private _datetype As Integer
            Public ReadOnly Property DateType() As Integer
                Get
                    Return _datetype
                End Get
            End Property
            Private _enddate As Date
            Public ReadOnly Property EndDate() As Date
                Get
                    Return _enddate
                End Get
            End Property

            Private _quotestate As String
            Public ReadOnly Property QuoteState() As String
                Get
                    Return _quotestate
                End Get
            End Property

            Private _quotestatus As String
            Public ReadOnly Property QuoteStatus() As String
                Get
                    Return _quotestatus
                End Get
            End Property

            ''' <summary>
            ''' The constructor takes Industry before Territory, while GetList declares Territories
            ''' before Industries. Arguments must be passed in the constructor's order.
            ''' </summary>
            Public Sub New(ByVal Customer As String, ByVal Group As String, ByVal SortCode As String, ByVal Industry As String, ByVal Territory As String, ByVal QuoteDateType As Integer, ByVal QuoteEndDate As Date, ByVal QuoteState As String, ByVal QuoteStatus As String)
                _customers = Customer
                _groups = Group
                _sortcodes = SortCode
                _territories = Territory
                _industries = Industry
                _datetype = QuoteDateType
                _enddate = QuoteEndDate
                _quotestate = QuoteState
                _quotestatus = QuoteStatus
            End Sub

        End Class


#End Region

#Region "Factory Methods"

        ''' <summary>
        ''' Return a list of Quotes based on the criteria provided.
        ''' </summary>
        ''' <param name="Customers">The customers for which to retrieve quotes</param>
        ''' <returns>A CleanseQuotesInfoList object.</returns>
        Public Shared Function GetList(ByVal Customers As String, ByVal Groups As String, _
                                  ByVal SortCodes As String, ByVal Territories As String, _
                                  ByVal Industries As String, ByVal QuoteDateType As Integer, _
                                  ByVal EndDate As Date, ByVal QuoteState As String, ByVal QuoteStatus As String) As CleanseQuotesInfoList

            ' Passes Industries before Territories to follow the WizardCriteria constructor.
            ' FetchChild creates the list as a child object, runs Child_Fetch and returns the
            ' filled list.
            Return CType(DataPortal.FetchChild(Of CleanseQuotesInfoList)(New WizardCriteria(Customers, _
                                                                                            Groups, _
                                                                                            SortCodes, _
                                                                                            Industries, _
                                                                                            Territories, _
                                                                                            QuoteDateType, _
                                                                                            EndDate, _
                                                                                            QuoteState, _
                                                                                            QuoteStatus)), _
                         CleanseQuotesInfoList)
        End Function


#End Region

#Region "Data Access"


#Region " Common "


#End Region

#Region " Copy "

        ' Created as required

#End Region

#Region " Child Data Portal "

        ''' <summary>
        ''' Runs [dr].[getQuotesToCleanse] with the wizard filters and adds one CleanseQuotesInfo
        ''' per returned row. List-change events are suppressed while rows are added.
        ''' </summary>
        Private Sub Child_Fetch(ByVal criteria As WizardCriteria)
            Me.RaiseListChangedEvents = False

            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd = ctx.Connection.CreateCommand

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[dr].[getQuotesToCleanse]"
                    ' The five selection filters are sent through the AddTableParameter extension,
                    ' each under its own table-valued parameter name.
                    cmd.Parameters.AddTableParameter("@CustomerId", criteria.Customers)
                    cmd.Parameters.AddTableParameter("@GroupId", criteria.Groups)

                    cmd.Parameters.AddTableParameter("@SortCodeId", criteria.SortCodes)
                    cmd.Parameters.AddTableParameter("@IndustryId", criteria.Industries)
                    cmd.Parameters.AddTableParameter("@TerritoryId", criteria.Territories)

                    ' DateType and EndDate are the only scalar parameters; QuoteState and
                    ' QuoteStatus go through AddTableParameter like the other filters.
                    cmd.Parameters.AddWithValue("@DateType", criteria.DateType)
                    cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)
                    cmd.Parameters.AddTableParameter("@QuoteState", criteria.QuoteState)
                    cmd.Parameters.AddTableParameter("@QuoteStatus", criteria.QuoteStatus)

                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While edr.Read
                            Me.Add(CleanseQuotesInfo.GetObject(edr))
                        End While
                    End Using

                End Using

            End Using

            ' The list is an editable BusinessListBase, so unlike the read-only lists it has no
            ' IsReadOnly flag to restore; only change events are turned back on.
            Me.RaiseListChangedEvents = True

        End Sub

#End Region

#End Region

    End Class

End Namespace
