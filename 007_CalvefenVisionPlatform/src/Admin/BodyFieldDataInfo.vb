Imports Csla
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Common.Transaction.Printing

Namespace Admin

''' <summary>
''' The values that fill the body fields of a transaction's e-mail: the account's name, the
''' transaction number, its reference and date, and the date of sending.
''' </summary>
<Serializable()> _
Public NotInheritable Class BodyFieldDataInfo
    Inherits CalvefenReadOnlyBase(Of BodyFieldDataInfo)

    Private _Entity As String = String.Empty
    Private _TransactionNumber As String = String.Empty
    Private _Reference As String = String.Empty
    Private _TransactionDate As Date?
    Private _CurrentDate As Date

    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property Entity() As String
        Get
            Return _Entity
        End Get
    End Property

    Public ReadOnly Property TransactionNumber() As String
        Get
            Return _TransactionNumber
        End Get
    End Property

    Public ReadOnly Property Reference() As String
        Get
            Return _Reference
        End Get
    End Property

    Public ReadOnly Property TransactionDate() As Date?
        Get
            Return _TransactionDate
        End Get
    End Property

    Public ReadOnly Property CurrentDate() As Date
        Get
            Return _CurrentDate
        End Get
    End Property

    Private Sub New()
    End Sub

    Friend Shared Function GetObject(ByVal entity As String, ByVal transactionNumber As String, ByVal reference As String, ByVal transactionDate As Date, ByVal currentDate As Date) As BodyFieldDataInfo
        Dim result As New BodyFieldDataInfo
        result._Entity = entity
        result._TransactionNumber = transactionNumber
        result._Reference = reference
        result._TransactionDate = transactionDate
        result._CurrentDate = currentDate
        Return result
    End Function

    ''' <summary>
    ''' Only the transaction number is known from a document source.
    ''' </summary>
    Friend Shared Function GetObject(ByVal source As Core.Transaction.ITransactionDocument) As BodyFieldDataInfo
        Dim result As New BodyFieldDataInfo
        result._TransactionNumber = source.TransactionReference
        result._CurrentDate = Now
        Return result
    End Function

    ''' <summary>
    ''' Without a transaction type the fields stay empty apart from the current date.
    ''' </summary>
    Friend Shared Function GetObject(ByVal transactionType As Integer?, ByVal transactionId As Integer) As BodyFieldDataInfo
        If Not transactionType.HasValue Then
            Dim result As New BodyFieldDataInfo
            result._CurrentDate = Now
            Return result
        End If
        Return GetObject(TransactionDocumentInfo.GetObject(CType(transactionType.Value, TransactionType), transactionId))
    End Function

End Class

End Namespace
