' Loads the rate lines of a contract enquiry as a read-only list of read-only items.
' ContractLineInfoList.GetList wraps an object id and object type in a private criteria object and
' passes it to the CSLA data portal, which runs DataPortal_Fetch. That method calls the stored
' procedure [cm].[getContractEnquiryLines] and builds one ContractLineInfo per row through
' GetObject and Child_Fetch. The list accepts items only while it is being filled.
' ContractLineInfo also implements IEnquiryDetail with fixed default values, so it can be used
' wherever enquiry details are expected.
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla

Namespace Common.Enquiry

    ''' <summary>
    ''' Serializable so instances can cross the CSLA data portal; values are set only by
    ''' Child_Fetch, because every public property is read-only and the constructor is protected.
    ''' </summary>
    <Serializable()> _
    Public Class ContractLineInfo
        Inherits Core.CalvefenReadOnlyBase(Of ContractLineInfo)
        Implements Core.IEnquiryDetail

#Region " Properties "

        ''' <summary>
        ''' Each property is registered with CSLA through a lambda that names the property, so
        ''' GetProperty and LoadProperty can reach the stored value without a backing field.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _ChargeRateGroupProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ChargeRateGroup)
        Public ReadOnly Property ChargeRateGroup() As String
            Get
                Return GetProperty(_ChargeRateGroupProperty)
            End Get
        End Property

        Private Shared ReadOnly _ChargeRateTypeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ChargeRateType)
        Public ReadOnly Property ChargeRateType() As String
            Get
                Return GetProperty(_ChargeRateTypeProperty)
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

        Private Shared ReadOnly _ContractChargeTypeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ContractChargeType)
        Public ReadOnly Property ContractChargeType() As String
            Get
                Return GetProperty(_ContractChargeTypeProperty)
            End Get
        End Property

        Private Shared ReadOnly _PriceScaleProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PriceScale)
        Public ReadOnly Property PriceScale() As String
            Get
                Return GetProperty(_PriceScaleProperty)
            End Get
        End Property

        Private Shared ReadOnly _ChargeRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.ChargeRate)
        Public ReadOnly Property ChargeRate() As Decimal
            Get
                Return GetProperty(_ChargeRateProperty)
            End Get
        End Property

#End Region

#Region " Factory Methods "
        Protected Sub New()
            ' require use of factory methods
        End Sub

        ''' <summary>
        ''' The reader must already be positioned on a row; FetchChild creates the object and runs
        ''' Child_Fetch on that current row, which never calls Read itself.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As ContractLineInfo
            Return DataPortal.FetchChild(Of ContractLineInfo)(edr)
        End Function

        ''' <summary>
        ''' Copies the current row's columns, matched by name, into the registered properties;
        ''' ChargeRate is the only numeric column read.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                LoadProperty(_IdProperty, 1)
                LoadProperty(Of String)(_ChargeRateGroupProperty, .GetString("ChargeRateGroup"))
                LoadProperty(Of String)(_ChargeRateTypeProperty, .GetString("ChargeRateType"))
                LoadProperty(Of String)(_CodeProperty, .GetString("Code"))
                LoadProperty(Of String)(_DescriptionProperty, .GetString("Description"))
                LoadProperty(Of String)(_ContractChargeTypeProperty, .GetString("ContractChargeType"))
                LoadProperty(Of String)(_PriceScaleProperty, .GetString("PriceScale"))
                LoadProperty(Of Decimal)(_ChargeRateProperty, .GetDecimal("ChargeRate"))
            End With
        End Sub
#End Region


        ''' <summary>
        ''' The IEnquiryDetail members are private, so they are reachable only through the
        ''' interface; each returns a fixed default (zero, Nothing, ObjectType.None or an empty
        ''' string) and none of them reads the fetched data.
        ''' </summary>
        Private ReadOnly Property LineNumber As Integer Implements Core.IEnquiryDetail.LineNumber
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Nothing here yields a Nullable with no value, so callers that test HasValue see no
        ''' transaction type.
        ''' </summary>
        Private ReadOnly Property TransactionType As System.Nullable(Of Core.Enumerations.TransactionType) Implements Core.IEnquiryDetail.TransactionType
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property TransactionId As Integer Implements Core.IEnquiryDetail.TransactionId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property AlternateTransactionType As System.Nullable(Of Core.Enumerations.TransactionType) Implements Core.IEnquiryDetail.AlternateTransactionType
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property AlternateTransactionId As Integer Implements Core.IEnquiryDetail.AlternateTransactionId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property ObjectId As Integer Implements Core.IEnquiryDetail.ObjectId
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' None is returned rather than the object type used to fetch the list, because the
        ''' criteria's type is not kept on the item.
        ''' </summary>
        Private ReadOnly Property ObjectType As Core.Enumerations.ObjectType Implements Core.IEnquiryDetail.ObjectType
            Get
                Return Core.Enumerations.ObjectType.None
            End Get
        End Property

        Private ReadOnly Property AuditNo As String Implements Core.IEnquiryDetail.AuditNo
            Get
                Return String.Empty
            End Get
        End Property

        Private ReadOnly Property SourceOrderId As Integer Implements Core.IEnquiryDetail.SourceOrderId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property SourceOrderLineId As Integer Implements Core.IEnquiryDetail.SourceOrderLineId
            Get
                Return 0
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Read-only collection of ContractLineInfo items; the private constructor means instances come
    ''' only from GetList through the data portal.
    ''' </summary>
    <Serializable()> _
    Public Class ContractLineInfoList
        Inherits Core.CalvefenReadOnlyListBase(Of ContractLineInfoList, ContractLineInfo)


        Private Sub New()
            ' require use of factory methods
        End Sub

        ''' <summary>
        ''' Friend, so only code in this assembly can request the lines; the data portal routes the
        ''' criteria type to the DataPortal_Fetch overload that takes it.
        ''' </summary>
        Friend Shared Function GetList(ObjectId As Integer, ObjectType As Core.Enumerations.ObjectType) As ContractLineInfoList
            Return Csla.DataPortal.Fetch(Of ContractLineInfoList)(New ContractTransactionViewCriteria(ObjectId, ObjectType))
        End Function


        Private Overloads Sub DataPortal_Fetch(criteria As ContractTransactionViewCriteria)

            ' IsReadOnly is lifted so Add is allowed during the load, and list-changed events are
            ' suppressed so bound controls do not react to each row; both are restored once the
            ' reader is done.
            IsReadOnly = False
            RaiseListChangedEvents = False
            ' The connection comes from the platform company manager; the nested Using blocks
            ' dispose the context, command and reader even if a row fails to load.
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cm].[getContractEnquiryLines]"

                    cmd.Parameters.AddWithValue("@ObjectId", criteria.ObjectId)
                    ' The criteria's VisionObjectType is sent as @ObjectType; AddWithValue infers
                    ' the SQL type from the enum's underlying integer.
                    cmd.Parameters.AddWithValue("@ObjectType", criteria.VisionObjectType)

                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        ' Each Read advances to the next row before GetObject copies it, so an
                        ' empty result leaves the list empty but still read-only afterwards.
                        While edr.Read
                            Me.Add(ContractLineInfo.GetObject(edr))
                        End While
                    End Using
                End Using
            End Using
            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

        ''' <summary>
        ''' Serializable criteria carrying the two values the stored procedure needs; the fields are
        ''' set once in the constructor and exposed read-only.
        ''' </summary>
        <Serializable()> _
        Private Class ContractTransactionViewCriteria
            Inherits CriteriaBase

            Private _ObjectId As Integer
            Public ReadOnly Property ObjectId() As Integer
                Get
                    Return _ObjectId
                End Get
            End Property

            Private _VisionObjectType As Core.Enumerations.ObjectType
            Public ReadOnly Property VisionObjectType() As Core.Enumerations.ObjectType
                Get
                    Return _VisionObjectType
                End Get
            End Property

            Public Sub New(ObjectId As Integer, ObjectType As Core.Enumerations.ObjectType)
                Me._ObjectId = ObjectId
                Me._VisionObjectType = ObjectType
            End Sub
        End Class

    End Class
End Namespace
