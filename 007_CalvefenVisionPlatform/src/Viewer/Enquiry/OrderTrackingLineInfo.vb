' Serves as the generic read-only base for order tracking lines: it defines the shared line
' properties and the fetch path, and each derived class supplies the column mapping. GetObject
' asks the CSLA data portal for a T, the portal calls Child_Fetch, and Child_Fetch passes the
' reader to the derived class's OnFetch. OnFetch loads values through the Protected Friend
' PropertyInfo fields, and the getters here read them back.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Exceptions
Imports Calvefen.Vision.Platform.Extensions

Namespace Viewer.Enquiry
    ''' <summary>
    ''' The constraint on T makes each derived class pass itself as T, so GetObject returns the
    ''' derived type without a cast.
    ''' </summary>
    <Serializable()> _
    Public MustInherit Class OrderTrackingLineInfo(Of T As OrderTrackingLineInfo(Of T))
        Inherits CalvefenReadOnlyBase(Of T)

#Region " Properties and Methods "

#Region " Properties "

        ''' <summary>
        ''' Shared fields in a generic class exist once per closed type, so each derived T gets its
        ''' own set of registrations. Protected Friend lets derived classes and this assembly pass
        ''' these fields to LoadProperty in OnFetch.
        ''' </summary>
        Protected Friend Shared _IdProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Protected Friend Shared _LineNoProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.LineNo)
        Public ReadOnly Property LineNo() As Integer
            Get
                Return GetProperty(_LineNoProperty)
            End Get
        End Property

        Protected Friend Shared _TransactionTypeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionType)
        Public ReadOnly Property TransactionType() As String
            Get
                Return GetProperty(_TransactionTypeProperty)
            End Get
        End Property

        Protected Friend Shared _TransactionIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionId)
        Public ReadOnly Property TransactionId() As String
            Get
                Return GetProperty(_TransactionIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Typed as the TransactionType enum, while TransactionType above is a String. Which value
        ''' lands in each is up to the derived OnFetch.
        ''' </summary>
        Protected Friend Shared _TransactionTypeIdProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(c) c.TransactionTypeId)
        Public ReadOnly Property TransactionTypeId() As TransactionType
            Get
                Return GetProperty(_TransactionTypeIdProperty)
            End Get
        End Property

        Protected Friend Shared _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionNumber)
        Public ReadOnly Property TransactionNumber() As String
            Get
                Return GetProperty(_TransactionNumberProperty)
            End Get
        End Property

        Protected Friend Shared _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        Protected Friend Shared _TransactionDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.TransactionDate)
        Public ReadOnly Property TransactionDate() As DateTime
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
        End Property

        Protected Friend Shared _QuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Quantity)
        Public ReadOnly Property Quantity() As Decimal
            Get
                Return GetProperty(_QuantityProperty)
            End Get
        End Property

        ''' <summary>
        ''' An Int32, not a Boolean. This class only returns whatever integer OnFetch loads.
        ''' </summary>
        Protected Friend Shared _IsLineOutstandingProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.IsLineOutstanding)
        Public ReadOnly Property IsLineOutstanding() As Int32
            Get
                Return GetProperty(_IsLineOutstandingProperty)
            End Get
        End Property

        Protected Friend Shared _LedgerCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LedgerCode)
        Public ReadOnly Property LedgerCode() As String
            Get
                Return GetProperty(_LedgerCodeProperty)
            End Get
        End Property

#End Region

#Region " Validation "
#End Region

#Region " Business Methods "


#End Region

#Region " Data Access "

        ''' <summary>
        ''' Derived classes must load the properties from the reader's current row here. It is
        ''' called once per object, from Child_Fetch, and nothing in the base loads any property
        ''' itself.
        ''' </summary>
        Protected Friend MustOverride Sub OnFetch(ByVal edr As ExtendedSafeDataReader)
        ''' <summary>
        ''' FetchChild creates a T and calls Child_Fetch with the same reader, which must already be
        ''' on a row. The caller moves the reader between rows.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As T
            Return DataPortal.FetchChild(Of T)(edr)
        End Function

        ''' <summary>
        ''' Found by the CSLA data portal by name and signature. Keeping it Private and delegating
        ''' to OnFetch stops derived classes from changing the fetch entry point.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            OnFetch(edr)
        End Sub


#End Region

#End Region

    End Class


End Namespace
