' Wraps one row of a customer's delivery-method data as a read-only CSLA child object. Another
' object holding an ExtendedSafeDataReader calls GetObject for the current row. GetObject passes
' the reader through DataPortal.FetchChild, and the data portal then runs Child_Fetch. Child_Fetch
' copies the columns into registered properties and derives a display string for the cut-off time.
' After loading, the properties expose these values only through getters.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Debtors

    <Serializable>
    Public NotInheritable Class CustomerDeliveryMethodInfo
        Inherits CalvefenReadOnlyBase(Of CustomerDeliveryMethodInfo)


        ''' <summary>
        ''' Each value is held in CSLA's field manager under a shared PropertyInfo key. It is
        ''' written only through LoadProperty in Child_Fetch, so the public properties need no
        ''' setters.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Int32
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _CustomerProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.Customer)
        Public ReadOnly Property Customer() As Int32
            Get
                Return GetProperty(_CustomerProperty)
            End Get
        End Property

        Private Shared ReadOnly _AccountNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountNumber)
        Public ReadOnly Property AccountNumber() As String
            Get
                Return GetProperty(_AccountNumberProperty)
            End Get
        End Property

        Private Shared ReadOnly _CutOffTimeAsStringProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CutOffTimeAsString)
        Public ReadOnly Property CutOffTimeAsString() As String
            Get
                Return GetProperty(_CutOffTimeAsStringProperty)
            End Get
        End Property

        Private Shared ReadOnly _DeliveryMethodProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.DeliveryMethod)
        Public ReadOnly Property DeliveryMethod() As Int32
            Get
                Return GetProperty(_DeliveryMethodProperty)
            End Get
        End Property

        Private Shared _PriorityProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.Priority)
        Public ReadOnly Property Priority() As Int32
            Get
                Return GetProperty(_PriorityProperty)
            End Get
        End Property

        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        Public ReadOnly Property Code() As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _CutOffTimeProperty As PropertyInfo(Of System.Nullable(Of TimeSpan)) = RegisterProperty(Of System.Nullable(Of TimeSpan))(Function(c) c.CutOffTime)
        Public ReadOnly Property CutOffTime() As System.Nullable(Of TimeSpan)
            Get
                Return GetProperty(_CutOffTimeProperty)
            End Get
        End Property

#Region " Factory "


        ''' <summary>
        ''' Being private, this constructor leaves GetObject and the data portal as the only way to
        ''' build an instance.
        ''' </summary>
        Private Sub New()
            ' prevent direct creation
        End Sub

        ''' <summary>
        ''' The reader must already be on a row. FetchChild passes the same reader into Child_Fetch,
        ''' which reads that row without advancing it.
        ''' </summary>
        Friend Shared Function GetObject(dr As ExtendedSafeDataReader) As CustomerDeliveryMethodInfo
            Return DataPortal.FetchChild(Of CustomerDeliveryMethodInfo)(dr)
        End Function

#End Region

#Region " Data Access "

        Private Sub Child_Fetch(edr As ExtendedSafeDataReader)
            ' Each column name given here must be present in the reader's result set.
            LoadProperty(_IdProperty, edr.GetInteger("DeliveryMethodId"))
            LoadProperty(_CustomerProperty, edr.GetInteger("CustomerId"))
            LoadProperty(_AccountNumberProperty, edr.GetString("AccountNumber"))
            ' This reads the same DeliveryMethodId column as Id, so both properties hold the same
            ' number.
            LoadProperty(_DeliveryMethodProperty, edr.GetInteger("DeliveryMethodId"))
            LoadProperty(_PriorityProperty, edr.GetInteger("Priority"))
            LoadProperty(_CodeProperty, edr.GetString("Code"))
            LoadProperty(_DescriptionProperty, edr.GetString("Description"))
            ' A null CutOffTime column becomes Nothing here rather than a zero TimeSpan.
            LoadProperty(_CutOffTimeProperty, edr.GetNullableTimeSpan("CutOffTime"))
            ' Only a non-null cut-off gets a display string. The time is added to today's date and
            ' formatted with the short-time pattern of the current culture. For example, 14:30
            ' becomes "2:30 PM" under en-US.
            If Not edr.IsDBNull("CutOffTime") Then LoadProperty(_CutOffTimeAsStringProperty, System.DateTime.Today.Add(edr.GetNullableTimeSpan("CutOffTime").GetValueOrDefault).ToString("t"))
        End Sub

#End Region

    End Class

End Namespace
