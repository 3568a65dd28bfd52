Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Core.Transaction
    ''' <summary>
    ''' Provides the system to add automated postings in a controlled manner.
    ''' </summary>
    <Serializable>
    Public Class AutoPostingList
        Inherits List(Of IPostGLTransactionLine)

        <Serializable>
        Private Class AutoPostingLine
            Implements IPostGLTransactionLine
            Private _record As IPostGLTransactionLine
            Public Property Credit As Decimal
            Public Property Debit As Decimal
            Sub AddTo(item As IPostGLTransactionLine)
                'Here we need to processs this like summing credit and debit amounts 
                'with the following rule.
                'IF the records amount is on the same SIDE as the incoming new item 
                'the knock the amounts thougher.
                'eg
                'DR 500
                'DR 100 (add 100 to 500) = 600 DEBIT

                'BUT ...
                'DR 500
                'CR 600 (sub 500 from 600) = CREDIT 100

                Credit += item.Credit
                Debit += item.Debit
                'At this point I could have DR 500 and CR 700 ($200 to the credit)
                'which translates to CR 200.
                'So now I can just blat out the lower nominal with the higher one.
                If (Credit >= Debit) Then
                    ' Equal sides land here and leave both amounts at zero, so Add removes the
                    ' line without putting one back.
                    Credit -= Debit
                    Debit = 0
                ElseIf (Debit >= Credit) Then
                    Debit -= Credit
                    Credit = 0
                End If
            End Sub

            Sub New(Record As IPostGLTransactionLine)
                _record = Record
                Credit = Record.Credit
                Debit = Record.Debit
            End Sub
            Private ReadOnly Property Account As Integer Implements IPostGLTransactionLine.Account
                Get
                    Return _record.Account
                End Get
            End Property

            Private ReadOnly Property Credit_Interface As Decimal Implements IPostGLTransactionLine.Credit
                Get
                    Return Credit
                End Get
            End Property

            Private ReadOnly Property Debit_Interface As Decimal Implements IPostGLTransactionLine.Debit
                Get
                    Return Debit
                End Get
            End Property

            Private ReadOnly Property Description As String Implements IPostGLTransactionLine.Description
                Get
                    Return _record.Description
                End Get
            End Property

            Private ReadOnly Property Project As Integer Implements IPostGLTransactionLine.Project
                Get
                    Return _record.Project
                End Get
            End Property

            Private ReadOnly Property Reference As String Implements IPostGLTransactionLine.Reference
                Get
                    Return _record.Reference
                End Get
            End Property

            Private ReadOnly Property TransactionDate As Date Implements IPostGLTransactionLine.TransactionDate
                Get
                    Return _record.TransactionDate
                End Get
            End Property

            ReadOnly Property ExternalReference As String Implements IPostGLTransactionLine.ExternalReference
                Get
                    Return _record.ExternalReference
                End Get
            End Property

            ReadOnly Property TransactionType As TransactionType Implements IPostGLTransactionLine.TransactionType
                Get
                    Return _record.TransactionType
                End Get
            End Property

        End Class

        ''' <summary>
        ''' This function will add an auto posting and check if there is a record pre-existing
        '''  to either merge or summarise the record.
        ''' </summary>
        Overloads Sub Add(item As IPostGLTransactionLine)
            ' Overloads hides List.Add only for calls made through an AutoPostingList reference.
            ' Adding through a List(Of IPostGLTransactionLine) or IList reference skips this
            ' merging. The match key is account, project, date, reference and type. Description
            ' and external reference are not compared, and the merged line keeps those of the
            ' earlier record.
            For Each record In Me
                'See if we can match a posting to the 
                If record.Account = item.Account AndAlso
                   record.Project = item.Project AndAlso
                   record.TransactionDate = item.TransactionDate AndAlso
                   record.Reference = item.Reference AndAlso
                   record.TransactionType = item.TransactionType Then
                    'A match has been found ... we need to represent the existing records
                    'in a collection that can be modified and then summarise the entries
                    Dim summarisedRecord As New AutoPostingLine(record)
                    ' Suppose an existing DR 500 meets a new CR 500. They net to zero, the old
                    ' line is removed and nothing is added back.
                    summarisedRecord.AddTo(item)
                    'Now I need to REMOVE the older record
                    Remove(record)

                    'Only add the record back in if the settlement is > 0
                    If (summarisedRecord.Debit > 0) OrElse
                       (summarisedRecord.Credit > 0) Then
                        MyBase.Add(summarisedRecord)
                    End If


                    ' Must stay right after the list is changed, because continuing this For Each
                    ' after Remove would throw InvalidOperationException. Stopping at the first
                    ' match keeps at most one line per key when every line comes through this
                    ' method.
                    Exit Sub 'from the routine.

                End If
            Next
            'If there is not an existing record to summarise then we must add this record to the list directly.
            If (item.Debit > 0) OrElse (item.Credit > 0) Then
                ' A new line with no positive amount, for example Debit 0 and Credit 0, is not
                ' stored.
                MyBase.Add(item)
            End If
        End Sub

        ''' <summary>
        ''' Books a signed gain as two balanced lines through Add, so they merge with existing lines
        ''' of the same key. A zero amount posts nothing. For example, GainAmount -40 gives control
        ''' CR 40 and loss DR 40. If the control account equals the gain or loss account, the pair
        ''' nets to zero and leaves no line. GLPosting throws if an account of 0 or less gets a
        ''' non-zero amount.
        ''' </summary>
        Public Sub AddControlGainLossAutomaticPostings(ControlAccount As Integer,
                                                 GainAccount As Integer,
                                                 LossAccount As Integer,
                                                 TransactionType As TransactionType,
                                                 GainAmount As Decimal,
                                                 TransactionDate As Date,
                                                 Description As String,
                                                 Reference As String,
                                                 ExternalReference As String,
                                                 Project As Integer)

            If (GainAmount > 0.0) Then
                'Must DR Supplier control direct.
                Add(GLPosting.NewObject(ControlAccount, GainAmount, 0.0, Description, Reference, ExternalReference, TransactionDate, TransactionType, Project))
                'Provide the Gain Amount into the Gain account
                Add(GLPosting.NewObject(GainAccount, 0.0, GainAmount, Description, Reference, ExternalReference, TransactionDate, TransactionType, Project))
            ElseIf (GainAmount < 0.0) Then
                'This is a Supplier Loss
                Add(GLPosting.NewObject(ControlAccount, 0.0, Math.Abs(GainAmount), Description, Reference, ExternalReference, TransactionDate, TransactionType, Project))
                Add(GLPosting.NewObject(LossAccount, Math.Abs(GainAmount), 0, Description, Reference, ExternalReference, TransactionDate, TransactionType, Project))
            End If
        End Sub

    End Class
End Namespace
