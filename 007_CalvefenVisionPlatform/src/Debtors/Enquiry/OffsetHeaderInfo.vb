' Holds one read-only offset header row: a transaction with its offset and outstanding amounts,
' who created it and when, its offset type, and the transaction it came from. OffsetHeaderInfoList
' creates each instance by passing a reader already positioned on a row to GetObject. GetObject
' goes through the CSLA data portal to Child_Fetch, which copies that row's columns into
' registered properties. The offset lines are not read with the header. LineList fetches them on
' first access, using the Id loaded from the TransactionId column.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Interfaces
Imports Calvefen.Vision.Platform.Core.Data

Namespace Debtors.Enquiry
''' <summary>
''' Serializable so the object can cross the CSLA data portal together with its loaded property
''' values.
''' </summary>
<Serializable()>
Public NotInheritable Class OffsetHeaderInfo
    Inherits CalvefenReadOnlyBase(Of OffsetHeaderInfo)

    ''' <summary>
    ''' Private constructor, so instances come only from GetObject through the data portal and are
    ''' filled in Child_Fetch.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Numbered from 1 to match the values Child_Fetch reads from the OffsetHeaderType column, so
    ''' the enum's default value 0 is not a named member.
    ''' </summary>
    Public Enum OffsetHeaderType
        Offset = 1
        NonOffset = 2
    End Enum

#Region " Properties "

    ''' <summary>
    ''' Each registered property is read through GetProperty, which applies CSLA read authorization.
    ''' Each is written only with LoadProperty during the fetch, so values are fixed once the row is
    ''' loaded. Id overrides the base member and is filled from the TransactionId column.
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

    ''' <summary>
    ''' The column holds an integer, which Child_Fetch converts to this enum with
    ''' LoadPropertyConvert.
    ''' </summary>
    Private Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(c) c.TransactionType)
    Public ReadOnly Property TransactionType() As TransactionType
        Get
            Return GetProperty(_TransactionTypeProperty)
        End Get
    End Property

    Private Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionNumber)
    Public ReadOnly Property TransactionNumber() As String
        Get
            Return GetProperty(_TransactionNumberProperty)
        End Get
    End Property

    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
    Public ReadOnly Property Description() As String
        Get
            Return GetProperty(_DescriptionProperty)
        End Get
    End Property

    ''' <summary>
    ''' The properties from here on have no access modifier, which Visual Basic treats as Public,
    ''' like the others.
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

    Protected Shared ReadOnly _CreatedOnProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.CreatedOn)
    ReadOnly Property CreatedOn() As Date
        Get
            Return GetProperty(_CreatedOnProperty)
        End Get
    End Property

    Protected Shared ReadOnly _CreatedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CreatedBy)
    ReadOnly Property CreatedBy() As String
        Get
            Return GetProperty(_CreatedByProperty)
        End Get
    End Property

    ''' <summary>
    ''' Reference is loaded from the ExternalReference column, not from a column named Reference.
    ''' </summary>
    Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
    ReadOnly Property Reference() As String
        Get
            Return GetProperty(_ReferenceProperty)
        End Get
    End Property
    Private Shared ReadOnly _AuditNoProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AuditNo)
    ReadOnly Property AuditNo() As String
        Get
            Return GetProperty(_AuditNoProperty)
        End Get
    End Property


    Private Shared ReadOnly _OffsetTypeProperty As PropertyInfo(Of OffsetHeaderType) = RegisterProperty(Of OffsetHeaderType)(Function(c) c.OffsetType)
    ReadOnly Property OffsetType() As OffsetHeaderType
        Get
            Return GetProperty(_OffsetTypeProperty)
        End Get
    End Property

    ''' <summary>
    ''' LineList is the one property not filled from the header row, so it is still empty after
    ''' Child_Fetch.
    ''' </summary>
    Private Shared ReadOnly _LineListProperty As PropertyInfo(Of OffsetLineInfoList) = RegisterProperty(Of OffsetLineInfoList)(Function(c) c.LineList)
    ReadOnly Property LineList() As OffsetLineInfoList
        Get
            ' ReadProperty tests for an unloaded list without applying authorization. The first
            ' read loads the lines for this header's Id, and later reads return the same list
            ' without another fetch.
            If ReadProperty(_LineListProperty) Is Nothing Then
                LoadProperty(_LineListProperty, OffsetLineInfoList.GetList(Id))
            End If
            Return GetProperty(_LineListProperty)
        End Get
    End Property

    Private Shared ReadOnly _ParentSourceIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ParentSourceId)
    Public ReadOnly Property ParentSourceId() As Integer
        Get
            Return GetProperty(_ParentSourceIdProperty)
        End Get
    End Property

    ''' <summary>
    ''' Filled by LoadPropertyConvert from the ParentSourceTransactionTypeId integer column, so it
    ''' holds a TransactionType enum value and not a raw number.
    ''' </summary>
    Private Shared ReadOnly _ParentSourceTransactionTypeIdProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(c) c.ParentSourceTransactionTypeId)
    Public ReadOnly Property ParentSourceTransactionTypeId() As TransactionType
        Get
            Return GetProperty(_ParentSourceTransactionTypeIdProperty)
        End Get
    End Property
#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' The caller must have advanced the reader to a row already. FetchChild creates a new instance
    ''' and calls the private Child_Fetch with the same reader.
    ''' </summary>
    Public Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As OffsetHeaderInfo

        Return DataPortal.FetchChild(Of OffsetHeaderInfo)(edr)

    End Function

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Copies the current row by column name, so the caller's result set must name each of these
    ''' columns. Nothing here advances the reader, and each load writes a separate property, so
    ''' their order does not matter.
    ''' </summary>
    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

        With edr
            LoadProperty(_IdProperty, .GetInteger("TransactionId"))
            ' LoadPropertyConvert turns the integer TransactionTypeId into the TransactionType
            ' enum before storing it.
            LoadPropertyConvert(_TransactionTypeProperty, .GetInteger("TransactionTypeId"))
            LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
            LoadProperty(_TransactionNumberProperty, .GetString("TransactionNumber"))
            LoadProperty(_DescriptionProperty, .GetString("Description"))
            LoadProperty(_AmountOffsetProperty, .GetDecimal("AmountOffset"))
            LoadProperty(_AmountOutstandingProperty, .GetDecimal("AmountOutstanding"))
            LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))
            LoadProperty(_CreatedByProperty, .GetString("CreatedBy"))
            LoadProperty(_ReferenceProperty, .GetString("ExternalReference"))
            ' OffsetType is read with GetEnum into the OffsetHeaderType enum declared above,
            ' rather than converted from an integer like the transaction types.
            LoadProperty(_OffsetTypeProperty, .GetEnum(Of OffsetHeaderType)("OffsetHeaderType"))
            LoadProperty(_AuditNoProperty, .GetString("AuditNo"))
            LoadProperty(_ParentSourceIdProperty, .GetInteger("ParentSourceId"))
            LoadPropertyConvert(_ParentSourceTransactionTypeIdProperty, .GetInteger("ParentSourceTransactionTypeId"))
        End With
    End Sub

#End Region

End Class

End Namespace
