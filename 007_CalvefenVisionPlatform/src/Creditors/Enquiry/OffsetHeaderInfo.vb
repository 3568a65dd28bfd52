' Holds one read-only row that describes a creditor transaction taking part in an offset, with its
' amounts, audit details and parent source. GetObject passes the current row of an open reader to
' the CSLA data portal. The data portal calls Child_Fetch, which copies each column into a
' registered property. After that the values are exposed only through read-only getters. The
' header's lines are not read with the row: LineList fetches them the first time it is read, using
' this object's Id, and keeps them for later calls.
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
    Public NotInheritable Class OffsetHeaderInfo
        Inherits CalvefenReadOnlyBase(Of OffsetHeaderInfo)

#Region " Types "

        ''' <summary>
        ''' Offset is pinned to 1, so NonOffset takes the value 2. Child_Fetch fills OffsetType from
        ''' the OffsetHeaderType column through GetEnum.
        ''' </summary>
        Public Enum OffsetHeaderType
            Offset = 1
            NonOffset
        End Enum

#End Region

#Region " Shared "

        ''' <summary>
        ''' Each registered PropertyInfo is the key that GetProperty, ReadProperty and LoadProperty
        ''' use to reach the stored value. The lambda ties the key to the public property of the
        ''' same name.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.Id)
        Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.TransactionDate)
        Private Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(c) c.TransactionType)
        Private Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionNumber)
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)

        ''' <summary>
        ''' These amount keys are read by the AmountOffset and AmountOutstanding getters and filled
        ''' from the columns of the same names in Child_Fetch.
        ''' </summary>
        Protected Shared ReadOnly _AmountOffsetProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.AmountOffset)
        Protected Shared ReadOnly _AmountOutstandingProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.AmountOutstanding)

        Protected Shared ReadOnly _CreatedOnProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.CreatedOn)
        Protected Shared ReadOnly _CreatedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CreatedBy)
        Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
        Private Shared ReadOnly _AuditNoProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AuditNo)
        Private Shared ReadOnly _OffsetTypeProperty As PropertyInfo(Of OffsetHeaderType) = RegisterProperty(Of OffsetHeaderType)(Function(c) c.OffsetType)
        ''' <summary>
        ''' No column fills this key, so LineList is still Nothing after Child_Fetch until its
        ''' getter loads it.
        ''' </summary>
        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of OffsetLineInfoList) = RegisterProperty(Of OffsetLineInfoList)(Function(c) c.LineList)
        Private Shared ReadOnly _ParentSourceIdProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.ParentSourceId)
        Private Shared ReadOnly _ParentSourceTransactionTypeIdProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(c) c.ParentSourceTransactionTypeId)

#End Region

#Region " Properties "

        ''' <summary>
        ''' GetProperty applies CSLA read authorization before returning the stored value.
        ''' Child_Fetch fills the values with LoadProperty, which skips that check.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Int32
            Get
                Return GetProperty(_IDProperty)
            End Get
        End Property

        Public ReadOnly Property TransactionDate As DateTime
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
        End Property

        Public ReadOnly Property TransactionType As TransactionType
            Get
                Return GetProperty(_TransactionTypeProperty)
            End Get
        End Property

        Public ReadOnly Property TransactionNumber As String
            Get
                Return GetProperty(_TransactionNumberProperty)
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

        Public ReadOnly Property CreatedOn As DateTime
            Get
                Return GetProperty(_CreatedOnProperty)
            End Get
        End Property

        Public ReadOnly Property CreatedBy As String
            Get
                Return GetProperty(_CreatedByProperty)
            End Get
        End Property

        Public ReadOnly Property Reference As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
        End Property

        Public ReadOnly Property AuditNo As String
            Get
                Return GetProperty(_AuditNoProperty)
            End Get
        End Property

        ''' <summary>
        ''' The value is 1 for Offset and 2 for NonOffset, as read from the OffsetHeaderType column.
        ''' </summary>
        Public ReadOnly Property OffsetType As OffsetHeaderType
            Get
                Return GetProperty(_OffsetTypeProperty)
            End Get
        End Property

        ''' <summary>
        ''' The lines are loaded lazily. The first read runs one line fetch for this header and
        ''' stores the result, so later reads return the same list without another query.
        ''' </summary>
        Public ReadOnly Property LineList As OffsetLineInfoList
            Get
                ' ReadProperty is used for the check so that only the stored value is tested, with
                ' no authorization step before the load decision.
                If ReadProperty(_LineListProperty) Is Nothing Then
                    ' The key is the header's Id, which came from the TransactionId column.
                    ' LoadProperty stores the fetched list under the LineList key.
                    LoadProperty(_LineListProperty, OffsetLineInfoList.GetList(Id))
                End If
                Return GetProperty(_LineListProperty)
            End Get
        End Property

        Public ReadOnly Property ParentSourceId() As Int32
            Get
                Return GetProperty(_ParentSourceIdProperty)
            End Get
        End Property

        Public ReadOnly Property ParentSourceTransactionTypeId As TransactionType
            Get
                Return GetProperty(_ParentSourceTransactionTypeIdProperty)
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
        ''' row, as OffsetHeaderInfoList does before each call.
        ''' </summary>
        Public Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As OffsetHeaderInfo
            Return DataPortal.FetchChild(Of OffsetHeaderInfo)(edr)
        End Function

        ''' <summary>
        ''' The data portal calls this from FetchChild. Every column name below must exist in the
        ''' reader's result set.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                ' Id is taken from TransactionId. The same value becomes the key that LineList
                ' passes to the line fetch.
                LoadProperty(_IdProperty, .GetInteger("TransactionId"))
                ' LoadPropertyConvert turns the stored integer into the TransactionType enum.
                LoadPropertyConvert(_TransactionTypeProperty, .GetInteger("TransactionTypeId"))
                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                LoadProperty(_TransactionNumberProperty, .GetString("TransactionNumber"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_AmountOffsetProperty, .GetDecimal("AmountOffset"))
                LoadProperty(_AmountOutstandingProperty, .GetDecimal("AmountOutstanding"))
                LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))
                LoadProperty(_CreatedByProperty, .GetString("CreatedBy"))
                ' Reference is filled from the ExternalReference column, not from a column named
                ' Reference.
                LoadProperty(_ReferenceProperty, .GetString("ExternalReference"))
                LoadProperty(_OffsetTypeProperty, .GetEnum(Of OffsetHeaderType)("OffsetHeaderType"))
                LoadProperty(_AuditNoProperty, .GetString("AuditNo"))
                LoadProperty(_ParentSourceIdProperty, .GetInteger("ParentSourceId"))
                LoadPropertyConvert(_ParentSourceTransactionTypeIdProperty, .GetInteger("ParentSourceTransactionTypeId"))
            End With
        End Sub

#End Region

#Region " Shared Methods "

#End Region

    End Class

End Namespace
