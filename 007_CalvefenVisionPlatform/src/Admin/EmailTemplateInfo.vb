' Builds a read-only snapshot of one e-mail template row from a data reader. GetObject hands the
' reader to the CSLA child data portal, which creates the object through the private constructor
' and calls Child_Fetch to copy the current row's columns into the private fields. The properties
' then only expose those fields. A row with no transaction type is treated as the statement
' template.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions

Namespace Admin
<Serializable()> Public NotInheritable Class EmailTemplateInfo
    Inherits CalvefenReadOnlyBase(Of EmailTemplateInfo)

#Region " Business Methods & Shared Methods "

    Private _Id As Integer
    Private _TransactionTypeId As Integer?
    Private _CreditorLedger As Boolean
    Private _DebtorLedger As Boolean
    Private _Type As String
    Private _Subject As String
    Private _Body As String

    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return _Id
        End Get
    End Property

    Public ReadOnly Property TransactionTypeId() As Integer?
        Get
            Return _TransactionTypeId
        End Get
    End Property

    Public ReadOnly Property CreditorLedger() As Boolean
        Get
            Return _CreditorLedger
        End Get
    End Property

    Public ReadOnly Property DebtorLedger() As Boolean
        Get
            Return _DebtorLedger
        End Get
    End Property

    Public ReadOnly Property Type() As String
        Get
            Return _Type
        End Get
    End Property

    Public ReadOnly Property [Subject]() As String
        Get
            Return _Subject
        End Get
    End Property

    Public ReadOnly Property Body() As String
        Get
            Return _Body
        End Get
    End Property

#End Region

#Region " Exists "

#End Region

#Region " Criteria "

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Private, so instances come only through the data portal in GetObject.
    ''' </summary>
    Private Sub New()
    End Sub

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' The reader must already be positioned on a row, because nothing here calls Read.
    ''' </summary>
    Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As EmailTemplateInfo
        Return DataPortal.FetchChild(Of EmailTemplateInfo)(edr)
    End Function

#End Region

#Region " Data Access "

    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
        With edr
            _Id = .GetInteger("EmailTemplateId")
            _Subject = .GetString("Subject")
            _Body = .GetString("Body")
            ' Worked example: a NULL TransactionTypeId gives Type "Statement" and a null
            ' TransactionTypeId. A value of N gives the TransactionType member for N. Its name
            ' under the "g" format, or the number itself if no member matches, is then passed
            ' through ToFriendlyName.
            If .IsDBNull("TransactionTypeId") Then
                _Type = "Statement"
                _TransactionTypeId = Nothing
            Else
                _TransactionTypeId = .GetInteger("TransactionTypeId")
                _Type = CType(.GetInteger("TransactionTypeId"), Enumerations.TransactionType).ToString("g").ToFriendlyName()
            End If
            _CreditorLedger = .GetBoolean("CreditorLedger")
            _DebtorLedger = .GetBoolean("DebtorLedger")
        End With
    End Sub

#End Region

End Class
End Namespace
