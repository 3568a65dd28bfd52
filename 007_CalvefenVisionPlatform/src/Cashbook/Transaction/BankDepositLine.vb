' Bank deposit lines are loaded from the getBankDepositList stored procedure, one line per row,
' and written back through updateBankDepositLine when the owning BankDeposit is saved.
' BankDepositLineList.GetList packs the bank, inclusive date and users into a private criteria
' object. Its Child_Fetch reads the rows and hands each one to BankDepositLine.GetObject. Every
' fetched line is marked dirty and included, so a save visits it. On save, the list passes the
' BankDeposit as parent to each line's Child_Update, which writes a line only while its Include
' flag is set. Apart from Include, line values are read-only and are set only during the fetch.
Imports Csla
Imports Csla.Serialization
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Extensions


Namespace Cashbook.Transaction

    ''' <summary>
    ''' One row of a bank deposit; its values come from the data reader in Child_Fetch, and Include,
    ''' the only settable property, decides whether Child_Update persists the line.
    ''' </summary>
    <Serializable()>
    Public Class BankDepositLine
        Inherits CalvefenBusinessBase(Of BankDepositLine)

#Region " Business Methods "

#Region " Properties and Methods "


#Region " Id "

        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_Id)
            End Get
        End Property
        Protected Shared ReadOnly _Id As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

#End Region

#Region " Amount "

        Public ReadOnly Property Amount() As Decimal
            Get
                Return GetProperty(_AmountProperty)
            End Get
        End Property
        Protected Shared ReadOnly _AmountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Amount)

#End Region

#Region " TransactionDate "

        Public ReadOnly Property TransactionDate() As Date
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
        End Property
        Protected Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.TransactionDate)

#End Region

#Region " Reference "

        ''' <summary>
        ''' Holds the cheque number for cheque lines and the transaction reference for all others;
        ''' the choice is made in Child_Fetch.
        ''' </summary>
        Public ReadOnly Property Reference() As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
        End Property
        Protected Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)

#End Region

#Region " ChequeNumber "

        Private Shared ReadOnly _ChequeNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ChequeNumber)
        Public ReadOnly Property ChequeNumber() As String
            Get
                Return GetProperty(_ChequeNumberProperty)
            End Get
        End Property

#End Region

#Region " BankBranchNumber "

        Private Shared ReadOnly _BankBranchNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BankBranchNumber)
        Public ReadOnly Property BankBranchNumber() As String
            Get
                Return GetProperty(_BankBranchNumberProperty)
            End Get
        End Property

#End Region

#Region " AccountNumber "

        Private Shared ReadOnly _AccountNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountNumber)
        Public ReadOnly Property AccountNumber() As String
            Get
                Return GetProperty(_AccountNumberProperty)
            End Get
        End Property

#End Region

#Region " Payee "

        Private Shared ReadOnly _PayeeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Payee)
        Public ReadOnly Property Payee() As String
            Get
                Return GetProperty(_PayeeProperty)
            End Get
        End Property

#End Region

#Region " Description "

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

#End Region

#Region " IsCash "
        Private Shared ReadOnly _IsCashProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsCash)
        Public ReadOnly Property IsCash() As Boolean
            Get
                Return GetProperty(_IsCashProperty)
            End Get
        End Property

#End Region

#Region " IsCheque "
        Private Shared ReadOnly _IsChequeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsCheque)
        Public ReadOnly Property IsCheque() As Boolean
            Get
                Return GetProperty(_IsChequeProperty)
            End Get
        End Property

#End Region

#Region " Include "

        ''' <summary>
        ''' Child_Fetch sets this True for every line; clearing it makes Child_Update skip the line
        ''' without writing or deleting anything.
        ''' </summary>
        Private Shared ReadOnly _includeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Include)
        Public Property Include() As Boolean
            Get

                Return GetProperty(_includeProperty)

            End Get
            Set(value As Boolean)
                SetProperty(_includeProperty, value)
            End Set
        End Property

#End Region

#End Region

#End Region

#Region " Factory Methods "

        Private Sub New()
            ' require use of factory methods
        End Sub

        ''' <summary>
        ''' Builds a line from the reader's current row; the caller must already have positioned the
        ''' reader with Read, because Child_Fetch only reads columns.
        ''' </summary>
        Friend Shared Function GetObject(edr As ExtendedSafeDataReader) As BankDepositLine
            Dim line = DataPortal.FetchChild(Of BankDepositLine)(edr)
            ' Marking the freshly fetched line dirty means the child data portal passes it to
            ' Child_Update on a later save instead of skipping it as unchanged.
            line.MarkDirty()
            Return line
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Copies the current row's columns by name into the properties with LoadProperty, which
        ''' sets values without running rules or marking the object dirty.
        ''' </summary>
        Private Sub Child_Fetch(edr As ExtendedSafeDataReader)

            With edr
                LoadProperty(_Id, .GetInteger("BankDepositLineId"))
                LoadProperty(_ChequeNumberProperty, .GetString("ChequeNumber"))
                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                LoadProperty(_BankBranchNumberProperty, .GetString("BankBranchNumber"))
                LoadProperty(_AccountNumberProperty, .GetString("AccountNumber"))
                LoadProperty(_PayeeProperty, .GetString("Payee"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                ' The Cash and Cheque columns are read independently, so both flags can be loaded
                ' as True or both as False.
                LoadProperty(_IsCashProperty, .GetBoolean("Cash"))
                LoadProperty(_IsChequeProperty, .GetBoolean("Cheque"))

                ' Reference follows the cheque flag: with Cheque = True and ChequeNumber 000123,
                ' Reference becomes 000123 whatever TransactionReference holds; with Cheque =
                ' False it takes TransactionReference.
                If .GetBoolean("Cheque") = True Then
                    LoadProperty(_ReferenceProperty, .GetString("ChequeNumber"))
                Else
                    LoadProperty(_ReferenceProperty, .GetString("TransactionReference"))
                End If

                LoadProperty(_AmountProperty, .GetDecimal("Amount"))

                ' Assigned through the property setter rather than LoadProperty, so this goes
                ' through SetProperty; every fetched line therefore starts included.
                Include = True

            End With

        End Sub

#End Region

#Region "Persistance "

        ''' <summary>
        ''' Sends only the line id, the parent deposit's id and an application key to the stored
        ''' procedure; the line's amount, date and other values are not passed.
        ''' </summary>
        Private Sub DoInsertUpdate(parent As BankDeposit)

            Using manager = Data.ConnectionManager.GetCompanyManager(Data.ConnectionManager.ConnectionType.Platform)
                Using cmd = manager.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cb].[updateBankDepositLine]"

                    With cmd.Parameters
                        .AddWithValue("@BankDepositLineId", Id)
                        .AddWithValue("@BankDepositId", parent.Id)
                        .AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")
                    End With

                    cmd.ExecuteNonQuery()

                    ' The log entry is written only after ExecuteNonQuery returns, so a failing
                    ' command raises before anything is logged. Lines from GetObject were marked
                    ' old by the fetch, so IsNew is False and the logged action is Update.
                    ApplicationLog.WriteEntry(Id, Me.GetType(), If(IsNew, ApplicationLogAction.Insert, ApplicationLogAction.Update))

                End Using

            End Using

        End Sub

        ''' <summary>
        ''' Reached through DataPortal.UpdateChild with the deposit as parent; a line whose Include
        ''' is False is left as it is in storage.
        ''' </summary>
        Private Sub Child_Update(parent As BankDeposit)

            If Include Then
                DoInsertUpdate(parent)
            End If

        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Child collection of deposit lines for one bank, inclusive transaction date and set of users;
    ''' it is filled through GetList and saved with the owning BankDeposit.
    ''' </summary>
    <Serializable()>
    Public Class BankDepositLineList
        Inherits CalvefenBusinessListBase(Of BankDepositLineList, BankDepositLine)

#Region " Business Methods "

#End Region

#Region " Criteria "
        ''' <summary>
        ''' Carries the GetList arguments through the data portal to Child_Fetch; its values are
        ''' fixed at construction.
        ''' </summary>
        Private Class BankDepositCriteria
            Inherits CriteriaBase

            Private _bankId As Integer
            Public ReadOnly Property BankId() As Integer
                Get
                    Return _bankId
                End Get
            End Property
            Private _inclusiveTransactionDate As Date
            Public ReadOnly Property InclusiveTransactionDate() As Date
                Get
                    Return _inclusiveTransactionDate
                End Get
            End Property
            Private _users As String
            Public ReadOnly Property Users() As String
                Get
                    Return _users
                End Get
            End Property


            Public Sub New(bankId As Integer, inclusiveTransactionDate As Date, users As String)
                _bankId = bankId
                _inclusiveTransactionDate = inclusiveTransactionDate
                _users = users

            End Sub
        End Class
#End Region

#Region " Factory Methods "

        Private Sub New()
            ' force use of factory methods
        End Sub

        ''' <summary>
        ''' Creates an empty child list without touching the database.
        ''' </summary>
        Friend Shared Function NewList() As BankDepositLineList
            Return DataPortal.CreateChild(Of BankDepositLineList)()
        End Function

        ''' <summary>
        ''' The arguments become a BankDepositCriteria, and that type selects the Child_Fetch
        ''' overload that takes it.
        ''' </summary>
        Public Shared Function GetList(BankId As Integer, InclusiveTransactionDate As DateTime, Users As String) As BankDepositLineList

            Return DataPortal.FetchChild(Of BankDepositLineList)(New BankDepositCriteria(BankId, InclusiveTransactionDate, Users))

        End Function

#End Region

#Region " Data Access "

        Private Overloads Sub Child_Fetch(criteria As BankDepositCriteria)

            ' Turned off during the load so bound controls receive no ListChanged event for each
            ' added row; it is turned back on at the end.
            Me.RaiseListChangedEvents = False

            Using manager = Data.ConnectionManager.GetCompanyManager(Data.ConnectionManager.ConnectionType.Platform)
                Using cmd = manager.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cb].[getBankDepositList]"
                    cmd.Parameters.AddWithValue("@BankId", criteria.BankId)
                    cmd.Parameters.AddWithValue("@InclusiveTransactionDate", criteria.InclusiveTransactionDate)
                    ' Users is passed as a table-valued parameter that the AddTableParameter
                    ' extension builds from the string.
                    cmd.Parameters.AddTableParameter("@Users", criteria.Users)

                    Using edr As New Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                        While edr.Read
                            ' Each row becomes one line; the loop advances the reader here, before
                            ' GetObject reads the columns.
                            Me.Add(BankDepositLine.GetObject(edr))
                        End While
                    End Using
                End Using
            End Using

            Me.RaiseListChangedEvents = True

        End Sub

        ''' <summary>
        ''' Passes the deposit bd to every line's Child_Update as its parent. Each line decides from
        ''' Include whether to write, so this loop visits excluded lines as well.
        ''' </summary>
        Public Overloads Sub Child_Update(bd As BankDeposit, line As BankDepositLineList)

            Me.RaiseListChangedEvents = False
                For Each p As BankDepositLine In Me
                    ' UpdateChild matches the one-element object array to the Child_Update(parent
                    ' As BankDeposit) signature.
                    DataPortal.UpdateChild(p, New Object() {bd})
                Next

            Me.RaiseListChangedEvents = True

        End Sub

#End Region

    End Class

End Namespace
