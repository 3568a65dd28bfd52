' Builds the list of customers for a statement run and the per-customer data used to print or
' email their statements. The list's Child_Fetch passes the wizard's filter collections and
' options to a stored procedure. It turns each returned row into a child object through GetObject
' and the data portal. Each child loads its descriptive fields and its statement email list, and
' it defaults Print or Email from whether that list is blank. A validation rule then checks the
' email list, and GetCustomerStatementListDataSet produces the report data for that single
' customer.
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Debtors.Enquiry
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Reporting.Debtors
Imports System.Text.RegularExpressions

Namespace Debtors.Transaction
    <Serializable()> _
    Public Class CustomerStatementWizardInfo
        Inherits CalvefenBusinessBase(Of CustomerStatementWizardInfo)

#Region " Business Properties & Methods "
        Private _Id As Int32
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return _Id
            End Get
        End Property

        Private _accountNumber As String
        Public ReadOnly Property AccountNumber() As String
            Get
                Return _accountNumber
            End Get
        End Property

        Private _accountName As String
        Public ReadOnly Property AccountName() As String
            Get
                Return _accountName
            End Get
        End Property

        Private Shared ReadOnly _PrintProperty As Csla.PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Print)
        Public Property Print() As Boolean
            Get
                Return GetProperty(_PrintProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_PrintProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _EmailProperty As Csla.PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Email)
        Public Property Email() As Boolean
            Get
                Return GetProperty(_EmailProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_EmailProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _EmailAddressProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.EmailAddress)
        Public Property EmailAddress() As String
            Get
                Return GetProperty(_EmailAddressProperty)
            End Get
            Set(value As String)
                SetProperty(_EmailAddressProperty, value)
            End Set
        End Property

        Private _group As String
        Public ReadOnly Property [Group]() As String
            Get
                Return _group
            End Get
        End Property

        Private _industry As String
        Public ReadOnly Property Industry() As String
            Get
                Return _industry
            End Get
        End Property


        Private _territory As String
        Public ReadOnly Property Territory() As String
            Get
                Return _territory
            End Get
        End Property

        Private _sortCode As String
        Public ReadOnly Property SortCode() As String
            Get
                Return _sortCode
            End Get
        End Property


        ''' <summary>
        ''' Builds report data for this customer alone by passing its Id, as a string, as the
        ''' report's Customers value. The caller supplies the transaction date and the age balance
        ''' option.
        ''' </summary>
        Public Function GetCustomerStatementListDataSet(TransactionDate As Date, AgeBalance As CustomerStatementListReportPlatform.AgeBalanceDetails) As DataSet
            Return New CustomerStatementListReportPlatform With {.Customers = _Id.ToString(), .TransactionDate = TransactionDate, .AgeBalance = AgeBalance}.GetReportData()
        End Function

#End Region

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ' The rule is attached to EmailAddress, but it also reads Email.
            ValidationRules.AddRule(Of CustomerStatementWizardInfo)(AddressOf CanEmail, _EmailAddressProperty)
            ' Because EmailAddress depends on Email, changing Email re-runs the rule on
            ' EmailAddress. Ticking Email while the address is blank therefore flags the error at
            ' once.
            ValidationRules.AddDependentProperty(_EmailProperty, _EmailAddressProperty)
        End Sub


        ''' <summary>
        ''' Returns True without checking anything when Email is False, so an invalid address only
        ''' matters for customers set to be emailed.
        ''' </summary>
        Private Shared Function CanEmail(target As CustomerStatementWizardInfo, e As Csla.Validation.RuleArgs) As Boolean
            Dim value As String = target.EmailAddress.Trim()

            If target.Email = True Then
                If String.IsNullOrWhiteSpace(value) OrElse value.First.Equals(";"c) OrElse value.Last.Equals(";"c) Then
                    e.Description = "Invalid email address"
                    Return False
                Else
                    Dim emailAddresses As String() = Split(target.EmailAddress, ";")

                    For Each emailAddress As String In emailAddresses
                        value = emailAddress

                        If Regex.Match(value.Trim(), Validation.HelperFunctions.GetRegExPattern(Calvefen.Vision.Platform.Validation.RegExPatterns.Email)).Success = False Then
                            e.Description = "An email address is not in the correct format"
                            Return False
                        End If
                    Next
                End If
            End If

            Return True
        End Function


#Region "Data Access & Factory Methods"
        ''' <summary>
        ''' Private, so instances come only from the data portal through GetObject.
        ''' </summary>
        Private Sub New()
            'Used with Fetch from child class
        End Sub

        ''' <summary>
        ''' The reader must already be positioned on a row. FetchChild creates the object and calls
        ''' Child_Fetch with that reader.
        ''' </summary>
        Friend Shared Function GetObject(edr As Data.ExtendedSafeDataReader) As CustomerStatementWizardInfo
            Return Csla.DataPortal.FetchChild(Of CustomerStatementWizardInfo)(edr)
        End Function

        ''' <summary>
        ''' Column names must match what the stored procedure returns.
        ''' </summary>
        Private Overloads Sub Child_Fetch(edr As Data.ExtendedSafeDataReader)
            With edr
                _Id = .GetInteger("CustomerId")
                _accountNumber = .GetString("Code")
                _accountName = .GetString("Name")
                _group = .GetString("GroupDescription")
                _industry = .GetString("IndustryDescription")
                _territory = .GetString("TerritoryDescription")
                _sortCode = .GetString("SortCodeDescription")

                ' Makes a separate lookup per customer using Id, so _Id must be assigned before
                ' this line. LoadProperty sets the value without running the validation rules.
                LoadProperty(_EmailAddressProperty, ContactInfoList.GetStatementEmailList(Id))
                ' Print and Email start as opposites: a blank email list means print, and any
                ' email list means email.
                LoadProperty(_PrintProperty, String.IsNullOrWhiteSpace(EmailAddress))
                LoadProperty(_EmailProperty, Not String.IsNullOrWhiteSpace(EmailAddress))
            End With
        End Sub
#End Region

    End Class

    <Serializable()> _
    Public Class CustomerStatementWizardInfoList
        Inherits CalvefenBusinessListBase(Of CustomerStatementWizardInfoList, CustomerStatementWizardInfo)

        Private Sub New()
        End Sub

        Public Shared Function GetList(criteria As CustomerStatementWizard) As CustomerStatementWizardInfoList
            Return Csla.DataPortal.FetchChild(Of CustomerStatementWizardInfoList)(criteria)
        End Function

        ''' <summary>
        ''' Turns off list-changed events so each Add during the load does not raise a notification.
        ''' They are turned back on after the reader and connection are closed.
        ''' </summary>
        Private Overloads Sub Child_Fetch(ByVal criteria As CustomerStatementWizard)
            RaiseListChangedEvents = False
            ' Uses the company's platform connection through the connection manager, and the Using
            ' block disposes of it.
            Using cm As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[dr].[getCustomersForStatementRun]"
                    With criteria
                        ' Each filter collection from the wizard goes to the procedure as a table
                        ' parameter. The procedure decides how an empty collection filters.
                        cmd.Parameters.AddTableParameter("@CustomerId", .Customers)
                        cmd.Parameters.AddTableParameter("@GroupId", .Groups)
                        cmd.Parameters.AddTableParameter("@SortCodeId", .SortCodes)
                        cmd.Parameters.AddTableParameter("@TerritoryId", .Territories)
                        cmd.Parameters.AddTableParameter("@IndustryId", .Industries)
                        cmd.Parameters.AddTableParameter("@TradingTermsId", .TradingTerms)
                        cmd.Parameters.AddWithValue("@TransactionDate", .TransactionDate)
                        cmd.Parameters.AddWithValue("@AgeBalance", .AgeBalance)
                        cmd.Parameters.AddWithValue("@IgnoreNegativeBalances", .IgnoreNegativeBalances)
                    End With

                    ' Adds one child per returned row, in the order the procedure returns them.
                    Using sdr = New Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                        While sdr.Read
                            Me.Add(CustomerStatementWizardInfo.GetObject(sdr))
                        End While
                    End Using
                End Using
            End Using
            RaiseListChangedEvents = True
        End Sub
    End Class

End Namespace
