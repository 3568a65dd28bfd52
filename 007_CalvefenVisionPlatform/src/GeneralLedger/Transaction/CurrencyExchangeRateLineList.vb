' Holds the editable buy and sell rates of each active non-base currency. When a line is saved
' with changed rates, it revalues the affected foreign-currency balances before it stores the new
' rates. The list loads one line per currency row. Each line's Child_Update reads the stored rates
' and fetches three result sets of affected transactions: bank, creditor and debtor. It turns each
' rate difference into gain or loss postings held in the line's own posting list, and sends
' creditor and debtor variations back through stored procedures. The owning transaction collects
' those postings through AddGeneralLedgerPostings after the update has run, and lines also expose
' a cached live rate that the list can reset.
Imports Csla
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Dynamic

Namespace GeneralLedger.Transaction

    ''' <summary>
    ''' One currency row with its editable rates. Id is loaded from the CurrencyId column, so it
    ''' identifies the currency itself rather than a separate rate record.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class CurrencyExchangeRateLine
        Inherits CalvefenGeneralBusinessBase(Of CurrencyExchangeRateLine)
        Implements ICurrencyExchangeRateTransactionLine

#Region " Properties & Methods "

#Region " Business Properties "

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

#Region " Code Property "

        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        ''' <summary>
        ''' Gets the Code.
        ''' </summary>
        ''' <value>The Code.</value>      
        Public ReadOnly Property Code() As String
            Get
                Return GetProperty(Of String)(_CodeProperty)
            End Get
        End Property

#End Region

#Region " Description Property "

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        ''' <summary>
        ''' Gets the Description.
        ''' </summary>
        ''' <value>The Description.</value>       
        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(Of String)(_DescriptionProperty)
            End Get
        End Property

#End Region

#Region " Buy Rate Property "

        ''' <summary>
        ''' The Range lower bound keeps the rate above zero once rules are checked, which matters
        ''' because the revaluation methods divide foreign amounts by this rate.
        ''' </summary>
        Private Shared ReadOnly _BuyRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.BuyRate)
        ''' <summary>
        ''' Gets the BuyRate.
        ''' </summary>
        ''' <value>The BuyRate.</value>
        <Range(0.00000001, 99999.99)>
        Public Property BuyRate() As Decimal
            Get
                Return GetProperty(Of Decimal)(_BuyRateProperty)
            End Get
            Set(value As Decimal)
                SetProperty(Of Decimal)(_BuyRateProperty, value)
            End Set
        End Property

#End Region

#Region " Sell Rate Property "

        Private Shared ReadOnly _SellRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.SellRate)
        ''' <summary>
        ''' Gets the SellRate.
        ''' </summary>
        ''' <value>The SellRate.</value>
        <Range(0.00000001, 99999.99)>
        Public Property SellRate() As Decimal
            Get
                Return GetProperty(Of Decimal)(_SellRateProperty)
            End Get
            Set(value As Decimal)
                SetProperty(Of Decimal)(_SellRateProperty, value)
            End Set
        End Property

#End Region

#Region " Live Rate Property "

        ''' <summary>
        ''' Cache of the formatted live rate. An empty string means it has not been looked up yet,
        ''' and ResetLiveRate returns it to that state so the next read queries again.
        ''' </summary>
        Private _LiveRate As String = String.Empty

        Public ReadOnly Property LiveRate() As String
            Get
                ' The rate is looked up only while the cache is empty. A non-positive rate, or any
                ' exception from the lookup, is stored as the text Unavailable, which is not empty
                ' and so also stays cached until reset.
                If _LiveRate = String.Empty Then
                    Try
                        Dim live_rate As Decimal = Common.Currency.GetLiveRate(Code)
                        If live_rate > 0 Then
                            ' Formatted with group separators and eight decimals; for example
                            ' 1234.5 gives 1,234.50000000 where comma and period are the group and
                            ' decimal separators.
                            _LiveRate = live_rate.ToString("#,0.00000000")
                        Else
                            _LiveRate = "Unavailable"
                        End If
                    Catch ex As Exception
                        _LiveRate = "Unavailable"
                    End Try
                End If
                Return _LiveRate
            End Get
        End Property

        Public Sub ResetLiveRate()
            _LiveRate = ""
        End Sub

#End Region

#Region " Auto Posting Property "

        ''' <summary>
        ''' Postings built by the last Child_Update. The list is replaced at the start of each
        ''' update, so it stays empty when neither rate changed.
        ''' </summary>
        Dim _autoPostingList As New AutoPostingList

        ''' <summary>
        ''' Appends this line's postings to the caller's list. It has to run after Child_Update,
        ''' because before that the list is empty or still holds the previous save's postings.
        ''' </summary>
        Friend Sub AddGeneralLedgerPostings(ByVal AutoPostings As AutoPostingList)
            AutoPostings.AddRange(Me._autoPostingList)
        End Sub

#End Region

#Region " Notes Property "

        Public Property Notes As String Implements ICurrencyExchangeRateTransactionLine.Notes


#End Region

#End Region

#End Region

#Region " Factory Methods "

        Private Sub New()
            Me.DisableIEditableObject = True
        End Sub

        ''' <summary>
        ''' Builds a line from the reader's current row through the data portal, which calls
        ''' Child_Fetch; advancing the reader is left to the caller.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As Core.Data.ExtendedSafeDataReader) As CurrencyExchangeRateLine
            Return DataPortal.FetchChild(Of CurrencyExchangeRateLine)(dr)
        End Function

#End Region

#Region " Data Access"

        Private Overloads Sub Child_Fetch(ByVal dr As Core.Data.ExtendedSafeDataReader)
            With dr
                LoadProperty(Of Integer)(_IdProperty, .GetInteger("CurrencyId"))
                LoadProperty(Of String)(_DescriptionProperty, .GetString("Description"))
                LoadProperty(Of String)(_CodeProperty, .GetString("Code"))
                LoadProperty(Of Decimal)(_BuyRateProperty, .GetDecimal("BuyRate"))
                LoadProperty(Of Decimal)(_SellRateProperty, .GetDecimal("SellRate"))
            End With
        End Sub

        ''' <summary>
        ''' Stored rates of this currency, read at the start of Child_Update. The processing methods
        ''' compare the edited rates against it, so it must be set before they run.
        ''' </summary>
        Private CurrencyDetails As Common.CurrencyDetailInfo

        ''' <summary>
        ''' Runs when the parent saves. Nothing is written, processed or logged when both edited
        ''' rates equal the stored ones.
        ''' </summary>
        Private Overloads Sub Child_Update(ByVal parent As CurrencyExchangeRate)
            _autoPostingList = New AutoPostingList
            CurrencyDetails = Common.CurrencyDetailInfo.GetObject(Me.Id)
            If Me.BuyRate <> CurrencyDetails.BuyRate OrElse
                Me.SellRate <> CurrencyDetails.SellRate Then

                ' Affected transactions are processed first and the new rates stored afterwards.
                ' If processing throws, the update procedure is never called.
                FetchAndProcessAffectedTransactions()
                Using ctx = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                    Using cm = ctx.Connection.CreateCommand
                        With cm
                            .CommandType = CommandType.StoredProcedure
                            .CommandText = "[gl].[updateCurrencyExchangeRate]"
                            With .Parameters
                                .AddWithValue("@CurrencyId", Me.Id)
                                ' Rates are stored rounded to eight decimals, with halves rounded
                                ' away from zero; for example 0.123456785 becomes 0.12345679.
                                .AddWithValue("@BuyRate", Decimal.Round(Me.BuyRate, 8, MidpointRounding.AwayFromZero))
                                .AddWithValue("@SellRate", Decimal.Round(Me.SellRate, 8, MidpointRounding.AwayFromZero))
                                ' The parent transaction's date, batch number and sequence number
                                ' are stored along with the new rates.
                                .AddWithValue("@TransactionDate", parent.TransactionDate)
                                .AddWithValue("@BatchNo", parent.BatchNo)
                                .AddWithValue("@SequenceNo", parent.SequenceNo)
                                .AddWithValue("@ModifiedBy", Security.Principal.CurrentPrincipal.UserName)
                                .AddWithValue("@ApplicationKey", "<APPLICATION_KEY>")
                            End With
                            .ExecuteNonQuery()

                            ' An edit is logged only on the branch where the rates were actually
                            ' written.
                            Admin.ApplicationLog.WriteEntry(Me.Id, Me.GetType, Core.Enumerations.ApplicationLogAction.Edit)
                        End With
                    End Using
                End Using
            End If
        End Sub

#Region " Process Affected Transactions "

        ''' <summary>
        ''' The procedure returns three result sets in a fixed order (bank, creditor, debtor) and
        ''' each NextResult moves to the next one. When a processor skips its set and leaves rows
        ''' unread, NextResult still moves past them.
        ''' </summary>
        Private Sub FetchAndProcessAffectedTransactions()
            Using ctx = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cm = ctx.Connection.CreateCommand
                    With cm
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "[trn].[getExchangeRateVariationTransactions]"
                        .Parameters.AddWithValue("@CurrencyId", Me.Id)
                        ' The revaluation date comes from the root transaction through the list's
                        ' RootParent, so the line must sit in a list whose parent implements
                        ' ICurrencyExchangeRateTransaction.
                        .Parameters.AddWithValue("@TransactionDate", DirectCast(Me.Parent, ICurrencyExchangeRateTransactionLineList).RootParent.TransactionDate)
                        Using edr = New Core.Data.ExtendedSafeDataReader(.ExecuteReader)
                            ProcessBankTransactions(edr)

                            edr.NextResult()
                            ProcessPostCRTransactions(edr)

                            edr.NextResult()
                            ProcessPostDRTransactions(edr)
                        End Using
                    End With
                End Using
            End Using
        End Sub

#Region " Process Bank Transactions "

        ''' <summary>
        ''' Computes a realised gain or loss for each bank account row, using the pair of rates
        ''' chosen by that account's valuation method. Rows whose two rates are equal produce no
        ''' posting.
        ''' </summary>
        Private Sub ProcessBankTransactions(ByVal dr As Core.Data.ExtendedSafeDataReader)
            With dr
                While .Read
                    Dim ACCOUNTID As Integer = .GetInteger("AccountId")
                    Dim GAINACCOUNTID As Integer = .GetInteger("RealisedGainAccountId")
                    Dim LOSSACCOUNTID As Integer = .GetInteger("RealisedLossAccountId")
                    Dim TXNCURRENCYRATE As Decimal
                    Dim CURRENTRATE As Decimal
                    ' Buy compares buy rates, Sell compares sell rates, and Average compares the
                    ' average rate.
                    Select Case .GetInteger("CurrencyValuationMethodId")
                        Case BankAccount.CurrencyValuationMethod.Buy
                            CURRENTRATE = Me.CurrencyDetails.BuyRate
                            TXNCURRENCYRATE = Me.BuyRate
                        Case BankAccount.CurrencyValuationMethod.Sell
                            TXNCURRENCYRATE = Me.SellRate
                            CURRENTRATE = Me.CurrencyDetails.SellRate
                        Case BankAccount.CurrencyValuationMethod.Average 'Average of Buy and Sell
                            ' Average example: a buy rate of 0.5 and a sell rate of 0.6 give 0.55,
                            ' rounded to eight decimals and compared with the stored average rate.
                            TXNCURRENCYRATE = Decimal.Round((Me.BuyRate + Me.SellRate) / 2, 8, MidpointRounding.AwayFromZero)
                            CURRENTRATE = Me.CurrencyDetails.AverageRate
                        Case Else
                            'this should not happen
                            TXNCURRENCYRATE = 1
                            CURRENTRATE = 1
                    End Select

                    If TXNCURRENCYRATE <> CURRENTRATE Then
                        ' Gain is the foreign amount converted at the new rate and rounded to the
                        ' currency's decimals, less the recorded local amount. For example,
                        ' foreign 1000 at rate 0.5 gives 2000, so a local amount of 1800 leaves a
                        ' gain of 200 and one of 2100 gives -100.
                        Dim Gain As Decimal = Decimal.Round(.GetDecimal("ForeignAmount") / TXNCURRENCYRATE, Common.UserDefaultManager.GetManager.CM.Currency.Decimals, MidpointRounding.AwayFromZero) - .GetDecimal("LocalAmount")
                        ' Posted on the row's own transaction date against the account and its
                        ' realised gain and loss accounts, with the sign of Gain passed through
                        ' unchanged.
                        _autoPostingList.AddControlGainLossAutomaticPostings(ACCOUNTID, GAINACCOUNTID, LOSSACCOUNTID, Core.Enumerations.TransactionType.CurrencyRevaluation, Gain, .GetDateTime("TransactionDate"), "AUTOPOSTING", "", "", 0)
                    End If
                End While
            End With
        End Sub

#End Region 'process Bank Transactions

#Region " Process Creditors and Debtors Transactions "

        ''' <summary>
        ''' Creditor rows are revalued only when the sell rate changed. Otherwise the result set is
        ''' left unread and no procedure is called.
        ''' </summary>
        Private Sub ProcessPostCRTransactions(ByVal dr As Core.Data.ExtendedSafeDataReader)
            If Me.SellRate <> CurrencyDetails.SellRate Then
                Using VariationTable As DataTable = GetVariationTransactionTable()

                    With dr
                        While .Read
                            Dim ACCOUNTID As Integer = .GetInteger("CreditorsAccountId")
                            Dim GAINACCOUNTID As Integer = .GetInteger("UnrealisedGainAccountId")
                            Dim LOSSACCOUNTID As Integer = .GetInteger("UnrealisedLossAccountId")
                            Dim TRANSID As Integer = .GetInteger("TransactionId")
                            Dim TRANSDATE As Date = .GetDateTime("TransactionDate").Date
                            ' Transactions dated on or before the revaluation date are moved to
                            ' that date; later ones keep their own date.
                            If TRANSDATE <= DirectCast(Me.Parent, ICurrencyExchangeRateTransactionLineList).RootParent.TransactionDate.Date Then
                                TRANSDATE = DirectCast(Me.Parent, ICurrencyExchangeRateTransactionLineList).RootParent.TransactionDate.Date
                            End If
                            ' Creditor gain has the opposite sign to debtor gain: it is the
                            ' recorded local amount less the new converted amount. For example,
                            ' local 1500 with foreign 600 at a sell rate of 0.5 (1200) gives a
                            ' gain of 300.
                            Dim Gain As Decimal = .GetDecimal("LocalAmount") - Decimal.Round(.GetDecimal("ForeignAmount") / SellRate, Common.UserDefaultManager.GetManager.CM.Currency.Decimals, MidpointRounding.AwayFromZero)
                            ' A posting is requested for every row, even when Gain is zero, while
                            ' only non-zero variations are written to the table.
                            _autoPostingList.AddControlGainLossAutomaticPostings(ACCOUNTID, GAINACCOUNTID, LOSSACCOUNTID, Core.Enumerations.TransactionType.CurrencyRevaluation, Gain, TRANSDATE, "AUTOPOSTING", "", "", 0)
                            If Gain <> 0 Then
                                ' The variation is split into two non-negative columns: a gain of
                                ' 40 gives 40 and 0, and a gain of -25 gives 0 and 25. The
                                ' argument order must match the columns of
                                ' GetVariationTransactionTable.
                                VariationTable.Rows.Add(TRANSID,
                                                        If(Gain > 0, Gain, 0D),
                                                        If(Gain < 0, -Gain, 0D),
                                                        TRANSDATE)
                            End If
                        End While
                    End With

                    Using ctx = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                        Using cm = ctx.Connection.CreateCommand
                            With cm
                                .CommandType = CommandType.StoredProcedure
                                .CommandText = "[trn].[updatePostCRGainLoss]"
                                With .Parameters
                                    ' The DataTable is passed as a table parameter and is sent
                                    ' even when no row had a variation.
                                    .AddWithValue("@Transactions", VariationTable)
                                    .AddWithValue("@UserName", Security.Principal.CurrentPrincipal.UserName)
                                    .AddWithValue("@ApplicationKey", "<APPLICATION_KEY>")
                                End With
                                .ExecuteNonQuery()
                            End With
                        End Using
                    End Using
                End Using
            End If
        End Sub

        ''' <summary>
        ''' Debtor rows follow the creditor pass but use the buy rate and run only when it changed.
        ''' Gain here is the converted amount less the recorded local amount: foreign 500 at 0.25 is
        ''' 2000, so a local amount of 1900 gives 100.
        ''' </summary>
        Private Sub ProcessPostDRTransactions(ByVal edr As Core.Data.ExtendedSafeDataReader)

            If Me.BuyRate <> CurrencyDetails.BuyRate Then
                Using VariationTable As DataTable = GetVariationTransactionTable()
                    With edr
                        While .Read
                            Dim ACCOUNTID As Integer = .GetInteger("DebtorsAccountId")
                            Dim GAINACCOUNTID As Integer = .GetInteger("UnrealisedGainAccountId")
                            Dim LOSSACCOUNTID As Integer = .GetInteger("UnrealisedLossAccountId")
                            Dim TRANSID As Integer = .GetInteger("TransactionId")
                            Dim TRANSDATE As Date = .GetDateTime("TransactionDate").Date
                            If TRANSDATE <= DirectCast(Me.Parent, ICurrencyExchangeRateTransactionLineList).RootParent.TransactionDate.Date Then
                                TRANSDATE = DirectCast(Me.Parent, ICurrencyExchangeRateTransactionLineList).RootParent.TransactionDate.Date
                            End If
                            Dim Gain As Decimal = Decimal.Round(.GetDecimal("ForeignAmount") / BuyRate, Common.UserDefaultManager.GetManager.CM.Currency.Decimals, MidpointRounding.AwayFromZero) - .GetDecimal("LocalAmount")
                            _autoPostingList.AddControlGainLossAutomaticPostings(ACCOUNTID, GAINACCOUNTID, LOSSACCOUNTID, Core.Enumerations.TransactionType.CurrencyRevaluation, Gain, TRANSDATE, "AUTOPOSTING", "", "", 0)
                            If Gain <> 0 Then
                                VariationTable.Rows.Add(TRANSID,
                                                        If(Gain > 0, Gain, 0D),
                                                        If(Gain < 0, -Gain, 0D),
                                                        TRANSDATE)
                            End If
                        End While
                    End With

                    Using ctx = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                        Using cm = ctx.Connection.CreateCommand
                            With cm
                                .CommandType = CommandType.StoredProcedure
                                ' Uses the same table layout as the creditor call; only the
                                ' procedure name differs.
                                .CommandText = "[trn].[updatePostDRGainLoss]"
                                With .Parameters
                                    .AddWithValue("@Transactions", VariationTable)
                                    .AddWithValue("@UserName", Security.Principal.CurrentPrincipal.UserName)
                                    .AddWithValue("@ApplicationKey", "<APPLICATION_KEY>")
                                End With
                                .ExecuteNonQuery()
                            End With
                        End Using
                    End Using
                End Using
            End If
        End Sub

#End Region 'process Debtors and Creditors

        ''' <summary>
        ''' Column names, types and order define the rows sent to both gain/loss procedures, and
        ''' Rows.Add fills these columns by position.
        ''' </summary>
        Private Function GetVariationTransactionTable() As DataTable
            Dim Table As New DataTable
            Table.Columns.Add("TransactionId", GetType(Integer))
            Table.Columns.Add("UnRealisedGain", GetType(Decimal))
            Table.Columns.Add("UnRealisedLoss", GetType(Decimal))
            Table.Columns.Add("TransactionDate", GetType(Date))
            Return Table
        End Function

#End Region 'process Affected Transactions

#End Region 'Data Access

#Region "ITransactionLine"


        Public Function Copy() As ITransactionLine Implements ITransactionLine.Copy
            Throw New NotImplementedException
        End Function

        Public Sub DoProcess() Implements ITransactionLine.DoProcess
            'Does Nothing
        End Sub

        ''' <summary>
        ''' Lets code that holds the line as an ITransactionLine flag it as changed so that it is
        ''' saved.
        ''' </summary>
        Private Sub ITransactionLine_MarkAsDirty() Implements ITransactionLine.MarkAsDirty
            Me.MarkDirty()
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Collection of currency lines under the exchange rate transaction, giving each line access to
    ''' the root transaction.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class CurrencyExchangeRateLineList
        Inherits CalvefenBusinessListBase(Of CurrencyExchangeRateLineList, CurrencyExchangeRateLine)
        Implements ICurrencyExchangeRateTransactionLineList

#Region " Properties & Methods "

        ''' <summary>
        ''' Clears every line's cached live rate so each line looks it up again the next time it is
        ''' read.
        ''' </summary>
        Public Overloads Sub RestLiveRates()
            Me.ToList.ForEach(Sub(obj)

                                  obj.ResetLiveRate()

                              End Sub)
        End Sub

        ''' <summary>
        ''' Convenience method to return the transaction root parent
        ''' </summary>
        Public ReadOnly Property RootParent As ICurrencyExchangeRateTransaction Implements ICurrencyExchangeRateTransactionLineList.RootParent
            Get
                ' DirectCast throws if the parent is of another type; the lines depend on this
                ' property for their transaction date.
                Return DirectCast(Me.Parent, ICurrencyExchangeRateTransaction)
            End Get
        End Property

#End Region

#Region " Factory Methods "

        Friend Shared Function GetList() As CurrencyExchangeRateLineList
            Return DataPortal.FetchChild(Of CurrencyExchangeRateLineList)()
        End Function

        Private Sub New()
            ' Require use of factory methods
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Loads one line per currency where IsActive is 1 and IsBase is not 1. List change events
        ''' are switched off while rows are added, so no ListChanged event is raised for each add.
        ''' </summary>
        Private Overloads Sub Child_Fetch()
            Me.RaiseListChangedEvents = False

            Using ctx = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cm = ctx.Connection.CreateCommand
                    With cm
                        .CommandType = CommandType.Text
                        .CommandText = String.Format("SELECT * FROM {0} WHERE {1} = 1 AND {2} <> 1", "[gl].[Currency]", "IsActive", "IsBase")
                        Using edr As New Core.Data.ExtendedSafeDataReader(.ExecuteReader)
                            While edr.Read
                                Me.Add(CurrencyExchangeRateLine.GetObject(edr))
                            End While
                        End Using
                    End With
                End Using
            End Using

            Me.RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

End Namespace
