Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.GeneralLedger


Namespace Service

    ''' <summary>
    ''' A readonly implementation that encapsulates the detail of a particular entity
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class ServiceGroupDetailInfo
        Inherits CalvefenReadOnlyBase(Of ServiceGroupDetailInfo)

#Region " Server-Side Code "

        ''' <summary>
        ''' The unique identifier of this instance as defined in the database
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

        ''' <summary>
        ''' The unique code identifying this instance. This value is used as the unique lookup to retrieve
        ''' a particular instance from the database
        ''' </summary>
        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)

        ''' <summary>
        ''' The description of this instance
        ''' </summary>
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)

        ''' <summary>
        ''' The sales control account of this instance
        ''' </summary>
        Private _SalesControlID As Integer
        ''' <summary>
        ''' Only the account id is kept when the group is fetched. The AccountDetailInfo object is
        ''' built on first use, so loading a group does not load all four accounts.
        ''' </summary>
        Private Shared ReadOnly _SalesControlProperty As PropertyInfo(Of AccountDetailInfo) = RegisterProperty(Of AccountDetailInfo)(Function(c) c.SalesControl)

        ''' <summary>
        ''' The purchases control account of this instance
        ''' </summary>
        Private _PurchasesControlID As Integer
        Private Shared ReadOnly _PurchasesControlProperty As PropertyInfo(Of AccountDetailInfo) = RegisterProperty(Of AccountDetailInfo)(Function(c) c.PurchasesControl)

        ''' <summary>
        ''' The closing work in progress control account of this instance
        ''' </summary>
        Private _ClosingWorkInProgressControlID As Integer
        Private Shared ReadOnly _ClosingWorkInProgressControlProperty As PropertyInfo(Of AccountDetailInfo) = RegisterProperty(Of AccountDetailInfo)(Function(c) c.ClosingWorkInProgressControl)

        ''' <summary>
        ''' The work in progress control account of this instance
        ''' </summary>
        Private _WorkInProgressControlID As Integer
        Private Shared ReadOnly _WorkInProgressControlProperty As PropertyInfo(Of AccountDetailInfo) = RegisterProperty(Of AccountDetailInfo)(Function(c) c.WorkInProgressControl)

        ''' <summary>
        ''' A flag indicating if the instance is active
        ''' </summary>
        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)

        ''' <summary>
        ''' Indicates if the object was successfully fetched from the database or constructed
        ''' empty
        ''' </summary>
        Private _isValid As Boolean = False

#End Region

#Region " Business Properties "

        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Public ReadOnly Property Code() As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
        End Property

        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Returns a read-only instance of <see cref="AccountDetailInfo" />
        ''' </summary>
        Public ReadOnly Property SalesControl() As AccountDetailInfo
            Get
                ' The first read of this property runs a separate AccountDetailInfo fetch using
                ' the stored id. Later reads return the cached object. If the group was not found,
                ' the id is 0 (the Integer default).
                If Not FieldManager.FieldExists(_SalesControlProperty) Then
                    LoadProperty(_SalesControlProperty, AccountDetailInfo.GetObject(_SalesControlID))
                End If
                Return GetProperty(_SalesControlProperty)
            End Get
        End Property

        ''' <summary>
        ''' Returns a read-only instance of <see cref="AccountDetailInfo" />
        ''' </summary>
        Public ReadOnly Property PurchasesControl() As AccountDetailInfo
            Get
                ' Loaded lazily, the same way as SalesControl, from the PurchasesAccountId read at
                ' fetch time.
                If Not FieldManager.FieldExists(_PurchasesControlProperty) Then
                    LoadProperty(_PurchasesControlProperty, AccountDetailInfo.GetObject(_PurchasesControlID))
                End If
                Return GetProperty(_PurchasesControlProperty)
            End Get
        End Property

        ''' <summary>
        ''' Returns a read-only instance of <see cref="AccountDetailInfo" />
        ''' </summary>
        Public ReadOnly Property ClosingWorkInProgressControl() As AccountDetailInfo
            Get
                ' Loaded lazily from the ClosingWIPAccountId read at fetch time.
                If Not FieldManager.FieldExists(_ClosingWorkInProgressControlProperty) Then
                    LoadProperty(_ClosingWorkInProgressControlProperty, AccountDetailInfo.GetObject(_ClosingWorkInProgressControlID))
                End If
                Return GetProperty(_ClosingWorkInProgressControlProperty)
            End Get
        End Property

        ''' <summary>
        ''' Returns a read-only instance of <see cref="AccountDetailInfo" />
        ''' </summary>
        Public ReadOnly Property WorkInProgressControl() As AccountDetailInfo
            Get
                ' Loaded lazily from BalanceSheetWIPAccountId. The name WorkInProgressControl
                ' stands for that column.
                If Not FieldManager.FieldExists(_WorkInProgressControlProperty) Then
                    LoadProperty(_WorkInProgressControlProperty, AccountDetailInfo.GetObject(_WorkInProgressControlID))
                End If
                Return GetProperty(_WorkInProgressControlProperty)
            End Get
        End Property


        ''' <summary>
        ''' Is the record active
        ''' </summary>
        Public ReadOnly Property Active() As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
        End Property

        ''' <summary>
        ''' Returns true if the instance was successfully loaded from the database
        ''' </summary>
        Public ReadOnly Property IsValid() As Boolean
            Get
                ' False when no row matched the id. Id, Code, Description and Active then hold
                ' their type defaults, so check this before trusting them.
                Return _isValid
            End Get
        End Property

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Use to load from the database
        ''' </summary>
        Public Shared Function GetObject(ByVal Id As Integer) As ServiceGroupDetailInfo

            ' The criteria object sends the id to DataPortal_Fetch. This may run on the
            ' application server rather than in the caller's process.
            Return DataPortal.Fetch(Of ServiceGroupDetailInfo)(New SingleCriteria(Of ServiceGroupDetailInfo, Integer)(Id))

        End Function

        ''' <summary>
        ''' Use to load from the database
        ''' </summary>
        Public Shared Function GetObject(ByVal code As String) As ServiceGroupDetailInfo

            Dim id As Integer
            Dim query As String = String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @Code", "ServiceGroupId", "[sv].[ServiceGroup]", _
                                                "Code")

            ' When no group has this code, the scalar is null and GetValueOrDefault gives 0. The
            ' fetch then runs for id 0 and normally returns an instance with IsValid False rather
            ' than Nothing. The code goes in as a parameter, not as SQL text.
            id = Core.Data.ScalarCommand.Execute(Of Integer?)(query, "@Code", code).GetValueOrDefault

            Return GetObject(id)

        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Creates a new readonly business object, used by the various <see cref="DataPortal"/> 
        ''' Create methods.
        ''' </summary>
        Private Sub New()
            ' require use of factory methods
        End Sub

        ''' <summary>
        ''' Loads the readonly properties into this instance
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of ServiceGroupDetailInfo, Integer))

            Using ctx As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    ' Selects every column, but fields are read by name below, so column order and
                    ' extra columns have no effect.
                    cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @ServiceGroupId", "[sv].[ServiceGroup]", "ServiceGroupId")

                    cmd.Parameters.AddWithValue("@ServiceGroupId", criteria.Value)

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        With dr
                            ' Only the first row is used. With no row, nothing is loaded and
                            ' _isValid stays False.
                            If .Read() Then
                                _isValid = True
                                ' The account ids are stored before any account property can be
                                ' read, because the lazy getters depend on them.
                                _SalesControlID = .GetInteger("SalesAccountId")
                                _PurchasesControlID = .GetInteger("PurchasesAccountId")
                                _ClosingWorkInProgressControlID = .GetInteger("ClosingWIPAccountId")
                                _WorkInProgressControlID = .GetInteger("BalanceSheetWIPAccountId")

                                LoadProperty(_IdProperty, .GetInteger("ServiceGroupId"))
                                LoadProperty(_CodeProperty, .GetString("Code"))
                                LoadProperty(_DescriptionProperty, .GetString("Description"))
                                LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                            End If
                        End With
                    End Using
                End Using
            End Using

        End Sub

#End Region

    End Class

End Namespace
