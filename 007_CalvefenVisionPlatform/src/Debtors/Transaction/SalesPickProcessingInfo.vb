' Holds a read-only summary of one sales pick for the processing lists. It is filled once from a
' data reader row and exposed only through getters. Instances come only from GetObject, which the
' list base class calls for each row of its stored procedure result; Child_Fetch then maps each
' column to its field. The delivery method cut-off is stored as a time of day and turned into a
' date-time on the day the row is read. The status text is derived from the name of the status
' enum value.
Imports Csla
Imports Calvefen.Vision.Platform.Extensions

Namespace Debtors.Transaction

    <Serializable>
    Public NotInheritable Class SalesPickProcessingInfo
        Inherits Core.CalvefenReadOnlyBase(Of SalesPickProcessingInfo)

#Region " Properties "

        ''' <summary>
        ''' These fields are written only in Child_Fetch, and nothing in the class changes them
        ''' afterwards.
        ''' </summary>
        Private _Id As Integer
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return _Id
            End Get
        End Property

        Private _PickNumber As String
        Public ReadOnly Property PickNumber() As String
            Get
                Return _PickNumber
            End Get
        End Property

        Private _PickReference As String
        Public ReadOnly Property PickReference() As String
            Get
                Return _PickReference
            End Get
        End Property

        Private _TransactionDate As DateTime
        Public ReadOnly Property TransactionDate() As DateTime
            Get
                Return _TransactionDate
            End Get
        End Property

        Private _DeliveryDate As DateTime
        Public ReadOnly Property DeliveryDate() As DateTime
            Get
                Return _DeliveryDate
            End Get
        End Property

        ''' <summary>
        ''' Filled from the UserName column of the pick row.
        ''' </summary>
        Private _Picker As String
        Public ReadOnly Property Picker() As String
            Get
                Return _Picker
            End Get
        End Property

        Private _Description As String
        Public ReadOnly Property Description() As String
            Get
                Return _Description
            End Get
        End Property

        Private _Notes As String
        Public ReadOnly Property Notes() As String
            Get
                Return _Notes
            End Get
        End Property

        Private _Status As Core.Enumerations.SalesPickStatus
        Public ReadOnly Property Status() As Core.Enumerations.SalesPickStatus
            Get
                Return _Status
            End Get
        End Property

        ''' <summary>
        ''' Built on each read from the enum member's name (the "g" format) and passed through
        ''' ToFriendlyName; a value with no named member gives ToFriendlyName its numeric string
        ''' instead.
        ''' </summary>
        Public ReadOnly Property StatusDescription() As String
            Get
                Return Me.Status.ToString("g").ToFriendlyName
            End Get
        End Property

        Private _DeliveryMethodCode As String
        Public ReadOnly Property DeliveryMethodCode() As String
            Get
                Return _DeliveryMethodCode
            End Get
        End Property

        Private _DeliveryMethodDescription As String
        Public ReadOnly Property DeliveryMethodDescription() As String
            Get
                Return _DeliveryMethodDescription
            End Get
        End Property

        ''' <summary>
        ''' Nothing when the row's cut-off column is null; otherwise a time on the date the row was
        ''' read.
        ''' </summary>
        Private _DeliveryMethodCutOffTime As DateTime?
        Public ReadOnly Property DeliveryMethodCutOffTime() As DateTime?
            Get
                Return _DeliveryMethodCutOffTime
            End Get
        End Property

        Private _OrderNumber As String
        Public ReadOnly Property OrderNumber() As String
            Get
                Return _OrderNumber
            End Get
        End Property

        Private _DeliveryCustomerCode As String
        Public ReadOnly Property DeliveryCustomerCode() As String
            Get
                Return _DeliveryCustomerCode
            End Get
        End Property

        Private _DeliveryCustomerName As String
        Public ReadOnly Property DeliveryCustomerName() As String
            Get
                Return _DeliveryCustomerName
            End Get
        End Property

#End Region

#Region " Factory Methods "

        Private Sub New()
        End Sub

    ''' <summary>
    ''' Declared Friend, so only code in this assembly, such as the list base's Fetch, can build
    ''' these rows.
    ''' </summary>
    Friend Shared Function GetObject(ByVal dr As Core.Data.ExtendedSafeDataReader) As SalesPickProcessingInfo
            Return DataPortal.FetchChild(Of SalesPickProcessingInfo)(dr)
        End Function

#End Region

#Region " Data Access "

        Private Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader)

            With edr

                ' Each call reads a named column of the current row, so the stored procedure
                ' result must include every one of these columns.
                _Id = .GetInteger("SalesPickId")
                _PickNumber = .GetString("SalesPickNumber")
                _PickReference = .GetString("Reference")
                _TransactionDate = .GetDateTime("TransactionDate")
                _DeliveryDate = .GetDateTime("DeliveryDate")
                _Picker = .GetString("UserName")
                _Description = .GetString("Description")
                _Notes = .GetString("Notes")
                _Status = .GetEnum(Of Core.Enumerations.SalesPickStatus)("StatusId")
                _DeliveryMethodCode = .GetString("DeliveryMethodCode")
                _DeliveryMethodDescription = .GetString("DeliveryMethodDescription")
                ' A cut-off of 17:30 read on a given day becomes that day at 17:30. A null cut-off
                ' skips the assignment and leaves the field Nothing. The column is read twice,
                ' once for the test and once for the value.
                If edr.GetNullableTimeSpan("DeliveryMethodCutOffTime").HasValue Then _DeliveryMethodCutOffTime = Date.Today.Add(edr.GetNullableTimeSpan("DeliveryMethodCutOffTime").GetValueOrDefault)
                _DeliveryCustomerCode = .GetString("DeliveryCustomerCode")
                _DeliveryCustomerName = .GetString("DeliveryCustomerName")
                _OrderNumber = .GetString("SalesOrderNumber")

            End With

        End Sub

#End Region

    End Class
End Namespace
