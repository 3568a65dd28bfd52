' Holds one read-only offset line: a transaction, the amount offset against it, its outstanding
' amount, and when and by whom the offset was made. A caller passes a reader positioned on a row
' to GetObject. GetObject goes through the CSLA data portal to Child_Fetch, which sets every
' property once from that row. After that the properties are only read through GetProperty.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Interfaces
Imports Calvefen.Vision.Platform.Core.Data

Namespace Debtors.Enquiry
<Serializable()>
Public NotInheritable Class OffsetLineInfo
    Inherits CalvefenReadOnlyBase(Of OffsetLineInfo)

    ''' <summary>
    ''' Private constructor, so instances come only through GetObject and the data portal.
    ''' </summary>
    Private Sub New()
    End Sub

#Region " Properties "

    ''' <summary>
    ''' Id is filled from the OffsetId column, whereas the header's Id comes from TransactionId.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.TransactionDate)
    Public ReadOnly Property TransactionDate() As Date
        Get
            Return GetProperty(_TransactionDateProperty)
        End Get
    End Property

    Private Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionNumber)
    Public ReadOnly Property TransactionNumber() As String
        Get
            Return GetProperty(_TransactionNumberProperty)
        End Get
    End Property


    Private Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(c) c.TransactionType)
    Public ReadOnly Property TransactionType() As TransactionType
        Get
            Return GetProperty(_TransactionTypeProperty)
        End Get
    End Property

    ''' <summary>
    ''' Unlike the other fields, this one lacks the Property suffix; Child_Fetch loads it from the
    ''' AuditNo column.
    ''' </summary>
    Private Shared ReadOnly _AuditNo As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AuditNo)
    Public ReadOnly Property AuditNo() As String
        Get
            Return GetProperty(_AuditNo)
        End Get
    End Property


    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
    Public ReadOnly Property Description() As String
        Get
            Return GetProperty(_DescriptionProperty)
        End Get
    End Property

    ''' <summary>
    ''' The properties from here on with no access modifier are treated by Visual Basic as Public.
    ''' </summary>
    Protected Shared ReadOnly _AmountOffsetProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.AmountOffset)
    ReadOnly Property AmountOffset() As Decimal
        Get
            Return GetProperty(_AmountOffsetProperty)
        End Get
    End Property

    Protected Shared ReadOnly _AmountOutstandingProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.AmountOutstanding)
    ReadOnly Property AmountOutstanding() As Decimal
        Get
            Return GetProperty(_AmountOutstandingProperty)
        End Get
    End Property

    ''' <summary>
    ''' OffsetDate and OffsetBy come from their own columns, separate from TransactionDate.
    ''' </summary>
    Private Shared ReadOnly _OffsetDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.OffsetDate)
    ReadOnly Property OffsetDate() As Date
        Get
            Return GetProperty(_OffsetDateProperty)
        End Get
    End Property

    Private Shared ReadOnly _OffsetByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.OffsetBy)
    ReadOnly Property OffsetBy() As String
        Get
            Return GetProperty(_OffsetByProperty)
        End Get
    End Property

    Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
    Public ReadOnly Property Reference() As String
        Get
            Return GetProperty(_ReferenceProperty)
        End Get
    End Property

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' The caller must have advanced the reader to a row already. FetchChild builds a new instance
    ''' and passes the same reader to Child_Fetch, which reads the row but does not advance the
    ''' reader.
    ''' </summary>
    Public Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As OffsetLineInfo

        Return DataPortal.FetchChild(Of OffsetLineInfo)(edr)

    End Function

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Reads the current row by column name, so the result set must contain each column named here.
    ''' Each load writes a separate property, so their order does not matter.
    ''' </summary>
    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

        With edr
            LoadProperty(_IdProperty, .GetInteger("OffsetId"))
            LoadProperty(_AuditNo, .GetString("AuditNo"))
            LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
            LoadProperty(_TransactionNumberProperty, .GetString("TransactionNumber"))
            LoadProperty(_DescriptionProperty, .GetString("Description"))
            LoadProperty(_AmountOffsetProperty, .GetDecimal("AmountOffset"))
            LoadProperty(_AmountOutstandingProperty, .GetDecimal("AmountOutstanding"))
            LoadProperty(_OffsetDateProperty, .GetDateTime("OffsetDate"))
            ' The transaction type arrives as an integer, and LoadPropertyConvert converts it to
            ' the TransactionType enum.
            LoadPropertyConvert(_TransactionTypeProperty, .GetInteger("TransactionTypeId"))
            LoadProperty(_OffsetByProperty, .GetString("OffsetBy"))
            ' Reference maps to the ExternalReference column, the same column name that
            ' OffsetHeaderInfo reads for its Reference.
            LoadProperty(_ReferenceProperty, .GetString("ExternalReference"))
        End With
    End Sub

#End Region

End Class
End Namespace
