' Read-only lines for an offset enquiry, with a list that turns every remaining row of an
' ExtendedSafeDataReader into one line each. GetList goes through the data portal to
' DataPortal_Fetch, which calls OnFetch. OnFetch advances the reader and, for each row, calls
' OffsetViewLineInfo.GetObject, whose Child_Fetch copies named columns into registered properties.
' Each line also implements IEnquiryDetail: its own id and type are the transaction, its parent id
' and type are the alternate transaction, and members with no backing column return fixed values.
' The caller supplies the reader positioned before its first row.
Imports System.Text
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Common.Enquiry

    <Serializable()> _
    Public NotInheritable Class OffsetViewLineInfo
        Inherits CalvefenReadOnlyBase(Of OffsetViewLineInfo)
        Implements IEnquiryDetail

#Region " Business Methods "


#End Region

#Region " Properties "
        ''' <summary>
        ''' Loaded from the "SourceId" column rather than a column named Id, and also reported
        ''' through IEnquiryDetail.TransactionId.
        ''' </summary>
        Protected Friend Shared _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Protected Friend Shared _TransactionTypeIdProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(c) c.TransactionTypeId)
        Public ReadOnly Property TransactionTypeId As TransactionType
            Get
                Return GetProperty(_TransactionTypeIdProperty)
            End Get
        End Property

        Protected Friend Shared _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
        Public ReadOnly Property Reference As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
        End Property

        Protected Friend Shared _ExternalReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ExternalReference)
        Public ReadOnly Property ExternalReference As String
            Get
                Return GetProperty(_ExternalReferenceProperty)
            End Get
        End Property

        Protected Friend Shared _OffsetDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.OffsetDate)
        Public ReadOnly Property OffsetDate As Date
            Get
                Return GetProperty(_OffsetDateProperty)
            End Get
        End Property

        Protected Friend Shared _AmountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Amount)
        Public ReadOnly Property Amount As Decimal
            Get
                Return GetProperty(_AmountProperty)
            End Get
        End Property

        Protected Friend Shared _ParentTransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ParentTransactionNumber)
        Public ReadOnly Property ParentTransactionNumber As String
            Get
                Return GetProperty(_ParentTransactionNumberProperty)
            End Get
        End Property

        ''' <summary>
        ''' Loaded from "ParentSourceId" and reported as IEnquiryDetail.AlternateTransactionId.
        ''' </summary>
        Protected Friend Shared _ParentIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ParentId)
        Public ReadOnly Property ParentId As Integer
            Get
                Return GetProperty(_ParentIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Nullable because Child_Fetch loads it only when "ParentSourceTransactionTypeId" is not
        ''' DBNull, so a line without a parent type keeps Nothing here.
        ''' </summary>
        Protected Friend Shared _ParentTransactionTypeIdProperty As PropertyInfo(Of Nullable(Of TransactionType)) = RegisterProperty(Of Nullable(Of TransactionType))(Function(c) c.ParentTransactionTypeId)
        Public ReadOnly Property ParentTransactionTypeId As Nullable(Of TransactionType)
            Get
                Return GetProperty(_ParentTransactionTypeIdProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ObjectTypeIdProperty As PropertyInfo(Of ObjectType) = RegisterProperty(Of ObjectType)(Function(c) c.ObjectTypeId)
        ''' <summary>
        ''' Gets the Object Type Id
        ''' </summary>
        Public ReadOnly Property ObjectTypeId As ObjectType
            Get
                Return GetProperty(_ObjectTypeIdProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ObjectIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ObjectId)
        ''' <summary>
        ''' Gets the Object Id
        ''' </summary>
        Public ReadOnly Property ObjectId As Integer
            Get
                Return GetProperty(_ObjectIdProperty)
            End Get
        End Property

        Private Shared ReadOnly _UserNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.UserName)

        Public ReadOnly Property UserName As String
            Get
                Return GetProperty(_UserNameProperty)
            End Get
        End Property

#End Region

#Region " Interface Properties "

        ''' <summary>
        ''' Nothing converted to Integer is 0, so enquiry consumers always see line number 0;
        ''' ObjectId, SourceOrderId and SourceOrderLineId below behave the same way.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_LineNumber As Integer Implements IEnquiryDetail.LineNumber
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Widens the non-nullable TransactionTypeId, so this interface value always has a value
        ''' for these lines.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_TransactionType As Nullable(Of TransactionType) Implements IEnquiryDetail.TransactionType
            Get
                Return TransactionTypeId
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetail_TransactionId As Integer Implements IEnquiryDetail.TransactionId
            Get
                Return Me.Id
            End Get
        End Property

        ''' <summary>
        ''' Unlike TransactionType, this can be Nothing when the row's parent type column was
        ''' DBNull.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_AlternateTransactionType As Nullable(Of TransactionType) Implements IEnquiryDetail.AlternateTransactionType
            Get
                Return ParentTransactionTypeId
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetail_AlternateTransactionId As Integer Implements IEnquiryDetail.AlternateTransactionId
            Get
                Return ParentId
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetail_ObjectId As Integer Implements IEnquiryDetail.ObjectId
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Fixed at ObjectType.None whatever the ObjectTypeId property holds.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_ObjectType As ObjectType Implements IEnquiryDetail.ObjectType
            Get
                Return ObjectType.None
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetail_AuditNo As String Implements IEnquiryDetail.AuditNo
            Get
                Return String.Empty
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetail_SourceOrderId As Integer Implements IEnquiryDetail.SourceOrderId
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetail_SourceOrderLineId As Integer Implements IEnquiryDetail.SourceOrderLineId
            Get
                Return Nothing
            End Get
        End Property

#End Region

#Region " Constructors "
        ''' <summary>
        ''' Private, so lines come only from GetObject through the data portal, which builds the
        ''' instance itself before calling Child_Fetch.
        ''' </summary>
        Private Sub New()

        End Sub

#End Region

#Region " Factory Methods "


        ''' <summary>
        ''' Reads the reader's current row, so the caller must already have called Read and received
        ''' True. FetchChild creates the line as a child and passes the same reader to Child_Fetch.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As OffsetViewLineInfo
            Return DataPortal.FetchChild(Of OffsetViewLineInfo)(edr)
        End Function

#End Region

#Region " Data Access "


        ''' <summary>
        ''' LoadProperty sets values without marking the object changed or raising property events,
        ''' which is what a read-only object needs during loading. Each column is read by name, so
        ''' the query feeding the reader must return every column named here.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            LoadProperty(_IdProperty, edr.GetInteger("SourceId"))
            LoadProperty(_TransactionTypeIdProperty, edr.GetEnum(Of TransactionType)("TransactionTypeId"))
            LoadProperty(_ReferenceProperty, edr.GetString("Reference"))
            LoadProperty(_ExternalReferenceProperty, edr.GetString("ExternalReference"))
            LoadProperty(_AmountProperty, edr.GetDecimal("Amount"))
            LoadProperty(_OffsetDateProperty, edr.GetDateTime("OffsetDate"))
            LoadProperty(_ParentIdProperty, edr.GetInteger("ParentSourceId"))
            LoadProperty(_UserNameProperty, edr.GetString("UserName"))
            ' The DBNull check comes first so that a missing parent type leaves the nullable
            ' property unset rather than loading a value from the null column.
            If Not edr.IsDBNull("ParentSourceTransactionTypeId") Then
                LoadProperty(_ParentTransactionTypeIdProperty, edr.GetNullableEnum(Of TransactionType)("ParentSourceTransactionTypeId"))
            End If
        End Sub

#End Region


    End Class

    <Serializable()> _
    Public Class OffsetViewLineInfoList
        Inherits CalvefenReadOnlyListBase(Of OffsetViewLineInfoList, OffsetViewLineInfo)

        Public Sub New()

        End Sub

#Region " Factory Methods "

        ''' <summary>
        ''' Public entry point. It consumes the reader from its current position to the end, so a
        ''' reader with no remaining rows yields an empty list.
        ''' </summary>
        Public Shared Function GetList(ByVal edr As ExtendedSafeDataReader) As OffsetViewLineInfoList
            Return DataPortal.Fetch(Of OffsetViewLineInfoList)(edr)
        End Function

#End Region

#Region " Data Access "

        Private Overloads Sub DataPortal_Fetch(ByVal edr As ExtendedSafeDataReader)
            OnFetch(edr)
        End Sub

        ''' <summary>
        ''' Protected Friend so that other code in the assembly can fill an existing list from a
        ''' reader. The list is unlocked for the additions and locked again afterwards.
        ''' </summary>
        Protected Friend Overloads Sub OnFetch(ByVal edr As ExtendedSafeDataReader)
            ' A read-only list rejects Add, so the lock must be lifted before the loop.
            Me.IsReadOnly = False
            ' Suppresses a ListChanged notification for every added line while loading.
            Me.RaiseListChangedEvents = False

            While edr.Read
                Me.Add(OffsetViewLineInfo.GetObject(edr))
            End While

            ' Re-locks the list and restores notifications, so consumers see it as read-only once
            ' loading is done.
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True

        End Sub

#End Region

    End Class

End Namespace
