' Holds one read-only offset line: its transaction date, number, type and reference, its offset
' and outstanding amounts, and the offset date and user. GetObject passes the current reader row
' to the CSLA data portal. The data portal calls Child_Fetch, which copies each column into a
' registered property. The object has no lazily loaded children, so every value is ready once the
' fetch returns. OffsetHeaderInfo.LineList gets these lines through OffsetLineInfoList.GetList,
' keyed by the header's Id.
Option Strict Off

Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Csla

Namespace Creditors.Enquiry

    ''' <summary>
    ''' Marked Serializable so CSLA can move the object through the data portal.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class OffsetLineInfo
        Inherits CalvefenReadOnlyBase(Of OffsetLineInfo)

#Region " Shared "

        ''' <summary>
        ''' Each registered PropertyInfo is the key that GetProperty and LoadProperty use to reach
        ''' the stored value behind the public property of the same name.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.Id)
        Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.TransactionDate)
        Private Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionNumber)
        Private Shared ReadOnly _AuditNoProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AuditNo)
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)

        ''' <summary>
        ''' The amount keys are filled from the AmountOffset and AmountOutstanding columns of the
        ''' row.
        ''' </summary>
        Protected Shared ReadOnly _AmountOffsetProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.AmountOffset)
        Protected Shared ReadOnly _AmountOutstandingProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.AmountOutstanding)
        ''' <summary>
        ''' OffsetDate and OffsetBy come from their own columns and are separate from
        ''' TransactionDate.
        ''' </summary>
        Private Shared ReadOnly _OffsetDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.OffsetDate)
        Private Shared ReadOnly _OffsetByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.OffsetBy)

        ''' <summary>
        ''' Child_Fetch fills this key from the integer TransactionTypeId column through
        ''' LoadPropertyConvert.
        ''' </summary>
        Protected Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(c) c.TransactionType)
        Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)

#End Region

#Region " Properties "

        ''' <summary>
        ''' Id is taken from the OffsetId column, not TransactionId as in OffsetHeaderInfo. A line's
        ''' Id and its header's Id therefore come from different keys and cannot be matched against
        ''' each other.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Int32
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Public ReadOnly Property TransactionDate As DateTime
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
        End Property

        Public ReadOnly Property TransactionNumber As String
            Get
                Return GetProperty(_TransactionNumberProperty)
            End Get
        End Property

        Public ReadOnly Property AuditNo As String
            Get
                Return GetProperty(_AuditNoProperty)
            End Get
        End Property

        Public ReadOnly Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        Public ReadOnly Property AmountOffset() As Decimal
            Get
                Return GetProperty(_AmountOffsetProperty)
            End Get
        End Property

        Public ReadOnly Property AmountOutstanding() As Decimal
            Get
                Return GetProperty(_AmountOutstandingProperty)
            End Get
        End Property

        ''' <summary>
        ''' This returns the date stored with the offset itself. The date of the underlying
        ''' transaction is held in TransactionDate.
        ''' </summary>
        Public ReadOnly Property OffsetDate As DateTime
            Get
                Return GetProperty(_OffsetDateProperty)
            End Get
        End Property

        ''' <summary>
        ''' This returns the value of the OffsetBy column, loaded as plain text.
        ''' </summary>
        Public ReadOnly Property OffsetBy As String
            Get
                Return GetProperty(_OffsetByProperty)
            End Get
        End Property

        Public ReadOnly Property TransactionType As TransactionType
            Get
                Return GetProperty(_TransactionTypeProperty)
            End Get
        End Property

        Public ReadOnly Property Reference As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
        End Property

#End Region

#Region " Methods "

        ''' <summary>
        ''' Instances come only from GetObject through the data portal.
        ''' </summary>
        Private Sub New()
            ' require use of factory methods
        End Sub

        ''' <summary>
        ''' This method never calls Read, so the caller must already have moved the reader onto a
        ''' row before each call.
        ''' </summary>
        Public Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As OffsetLineInfo
            Return DataPortal.FetchChild(Of OffsetLineInfo)(edr)
        End Function

        ''' <summary>
        ''' The data portal calls this from FetchChild. Each column name below must exist in the
        ''' reader's result set, or the fetch of that line fails.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                ' The line's Id comes from OffsetId. This is the value Id returns for the line.
                LoadProperty(_IdProperty, .GetInteger("OffsetId"))
                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                LoadProperty(_TransactionNumberProperty, .GetString("TransactionNumber"))
                LoadProperty(_AuditNoProperty, .GetString("AuditNo"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_AmountOffsetProperty, .GetDecimal("AmountOffset"))
                LoadProperty(_AmountOutstandingProperty, .GetDecimal("AmountOutstanding"))
                LoadProperty(_OffsetDateProperty, .GetDateTime("OffsetDate"))
                ' LoadPropertyConvert turns the stored integer into the TransactionType enum.
                LoadPropertyConvert(_TransactionTypeProperty, .GetInteger("TransactionTypeId"))
                LoadProperty(_OffsetByProperty, .GetString("OffsetBy"))
                ' Reference is filled from the ExternalReference column, as it is in
                ' OffsetHeaderInfo.
                LoadProperty(_ReferenceProperty, .GetString("ExternalReference"))
            End With
        End Sub

#End Region

#Region " Shared Methods "

#End Region

    End Class

End Namespace
