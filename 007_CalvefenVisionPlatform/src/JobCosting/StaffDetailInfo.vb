' Read-only objects that load labour rate and staff records from the platform database, plus a
' lightweight staff summary filled from a reader that a parent supplies. The two detail classes
' follow one pattern. GetObject(code) turns the code into an ID with a scalar query and passes it
' to GetObject(Id). GetObject(Id) goes through the DataPortal to the private DataPortal_Fetch,
' which reads one row into the registered properties and sets IsValid only when a row is found.
' StaffDetailInfo keeps only the labour rate and staff type IDs from its row and fetches those
' objects on first access, while its physical address is loaded during the fetch.
' LabourRateDetailInfo also works out a unit charge rate, preferring a contract price from the
' pricing engine over its own stored ChargeRate.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Debtors
Imports Calvefen.Vision.Platform.Service

Namespace JobCosting
    ''' <summary>
    ''' Read-only labour rate record; the private constructor means instances come only from the
    ''' GetObject factories through the DataPortal.
    ''' </summary>
    <Serializable()> Public NotInheritable Class LabourRateDetailInfo
        Inherits CalvefenReadOnlyBase(Of LabourRateDetailInfo)

#Region " Business Properties "

        ''' <summary>
        ''' Overrides the base Id and is filled from the LabourRateId column during the fetch.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c As LabourRateDetailInfo) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As LabourRateDetailInfo) c.Code)
        Public ReadOnly Property Code() As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As LabourRateDetailInfo) c.Description)
        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _CostRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c As LabourRateDetailInfo) c.CostRate)
        Public ReadOnly Property CostRate() As Decimal
            Get
                Return GetProperty(_CostRateProperty)
            End Get
        End Property

        ''' <summary>
        ''' Stored charge rate, returned by CalculateUnitChargeRate whenever the pricing engine does
        ''' not report a contract price.
        ''' </summary>
        Private Shared ReadOnly _ChargeRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c As LabourRateDetailInfo) c.ChargeRate)
        Public ReadOnly Property ChargeRate() As Decimal
            Get
                Return GetProperty(_ChargeRateProperty)
            End Get
        End Property

        Private Shared ReadOnly _JobActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c As LabourRateDetailInfo) c.JobActive)
        Public ReadOnly Property JobActive() As Boolean
            Get
                Return GetProperty(_JobActiveProperty)
            End Get
        End Property

        Private Shared ReadOnly _ServiceActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c As LabourRateDetailInfo) c.ServiceActive)
        Public ReadOnly Property ServiceActive() As Boolean
            Get
                Return GetProperty(_ServiceActiveProperty)
            End Get
        End Property

        ''' <summary>
        ''' Filled from the CostRateIsVariable column, so the property name does not match the
        ''' column name.
        ''' </summary>
        Private Shared ReadOnly _CostVariableProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c As LabourRateDetailInfo) c.CostVariable)
        Public ReadOnly Property CostVariable() As Boolean
            Get
                Return GetProperty(_CostVariableProperty)
            End Get
        End Property

        ''' <summary>
        ''' Filled from the ChargeRateIsVariable column.
        ''' </summary>
        Private Shared ReadOnly _ChargeVariableProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c As LabourRateDetailInfo) c.ChargeVariable)
        Public ReadOnly Property ChargeVariable() As Boolean
            Get
                Return GetProperty(_ChargeVariableProperty)
            End Get
        End Property

#End Region

#Region "Query Properties"


#End Region

#Region "Methods"

        ''' <summary>
        ''' Asks the pricing engine for a contract labour price for this rate, service item,
        ''' customer and priority on the given date, and returns either that price or the stored
        ''' ChargeRate. For example, a contract result of 85.5 against a ChargeRate of 95 returns
        ''' 85.5, and any non-contract result returns 95.
        ''' </summary>
        Friend Function CalculateUnitChargeRate(serviceItem As ServiceItemDetailInfo, customer As CustomerDetailInfo, TransactionDate As Date, priority As Common.PriorityDetailInfo) As Decimal

            Dim servicePrice As Core.Transaction.PricingEngine.PriceInfo

            ' Uses a price precision of 4 and tax code 0, and only the exclusive unit price is
            ' read from the result.
            servicePrice = GetContractLabourPrice(serviceItem, customer, priority, TransactionDate, 4, 0)

            ' Only the Contract pricing method overrides the stored rate; every other method falls
            ' back to ChargeRate.
            If servicePrice.PricingMethod = Enumerations.PricingMethod.Contract Then
                Return servicePrice.ExclusiveUnitPrice
            Else
                Return ChargeRate
            End If

        End Function

        ''' <summary>
        ''' Job-based overload that passes the job and this rate to the pricing engine, leaving
        ''' precision and tax code to the caller.
        ''' </summary>
        Friend Function GetContractLabourPrice(job As JobDetailInfo, transactionDate As Date, pricePrecision As Integer, TaxCodeId As Integer) As Core.Transaction.PricingEngine.PriceInfo
            Return Core.Transaction.PricingEngine.GetContractLabourPrice(job, Me, transactionDate, pricePrecision, TaxCodeId)
        End Function

        ''' <summary>
        ''' Service-item overload that CalculateUnitChargeRate calls; it passes this rate together
        ''' with the customer and priority to the pricing engine.
        ''' </summary>
        Friend Function GetContractLabourPrice(serviceItem As ServiceItemDetailInfo, customer As CustomerDetailInfo, priority As Common.PriorityDetailInfo, transactionDate As Date, pricePrecision As Integer, TaxCodeId As Integer) As Core.Transaction.PricingEngine.PriceInfo
            Return Core.Transaction.PricingEngine.GetContractLabourPrice(serviceItem, customer, Me, priority, transactionDate, pricePrecision, TaxCodeId)
        End Function

#End Region

#Region "Factory Methods"

        ''' <summary>
        ''' Kept private so the DataPortal creates instances through the factory methods.
        ''' </summary>
        Private Sub New()
            ' require use of factory methods
        End Sub

        ''' <summary>
        ''' Stays False when the fetch finds no matching row, and the properties then keep their
        ''' defaults, so callers should check IsValid rather than expect Nothing.
        ''' </summary>
        Private _isValid As Boolean = False
        Public ReadOnly Property IsValid() As Boolean
            Get
                Return _isValid
            End Get
        End Property

        ''' <summary>
        ''' Factory method. Retrieves a single Labour Rate based on a 
        ''' provided unique ID.
        ''' </summary>
        ''' <param name="Id">A unique ID</param>
        ''' <returns>A populated <see cref="LabourRateDetailInfo">Labour Rate Detail DTO</see></returns>
        Public Shared Function GetObject(Id As Integer) As LabourRateDetailInfo
            ' Wraps the ID in a SingleCriteria, which the DataPortal routes to the private
            ' DataPortal_Fetch; an object is returned even when no row matches.
            Return DataPortal.Fetch(Of LabourRateDetailInfo)(New SingleCriteria(Of LabourRateDetailInfo, Integer)(Id))
        End Function

        ''' <summary>
        ''' Factory method. Retrieves a single Labour Rate based on a 
        ''' provided unique code.
        ''' </summary>
        ''' <param name="code">A unique Code</param>
        ''' <returns>A populated <see cref="LabourRateDetailInfo">Labour Rate Detail DTO</see></returns>
        Public Shared Function GetObject(code As String) As LabourRateDetailInfo
            ' Resolves the code to a LabourRateId with a parameterised scalar query. If no row
            ' matches, the nullable result becomes 0 and the ID lookup then runs with 0, which
            ' leaves IsValid False unless a rate with that ID exists.
            Return GetObject(ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @Code", "LabourRateId", "[cm].[LabourRate]", "Code"), "@Code", code).GetValueOrDefault(0))
        End Function

        ''' <summary>
        ''' Data Portal Fetch Method. Used to retrieve a <see cref="LabourRateDetailInfo">Labour Rate Detail DTO</see> based 
        ''' upon a Fetch operation initiated by the Data Portal.
        ''' </summary>
        ''' <param name="criteria">A <see cref="SingleCriteria"> Single Criteria</see> wrapper containing 
        ''' the primary key value of the requested Labour Rate.</param>
        Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of LabourRateDetailInfo, Integer))

            ' Opens a platform connection from the company connection manager; the Using block
            ' disposes it when the fetch ends.
            Using CONN As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using CMD As SqlCommand = CONN.Connection.CreateCommand()
                    CMD.CommandType = CommandType.Text
                    ' Table and column names are fixed literals formatted into the text, and only
                    ' the key value is passed as a parameter.
                    CMD.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = {2}",
                             "[cm].[LabourRate]",
                             "LabourRateId",
                             "@LabourRateId")
                    CMD.Parameters.AddWithValue("@LabourRateId",
                                                criteria.Value)
                    Using DR As New ExtendedSafeDataReader(CMD.ExecuteReader())
                        With DR
                            ' Reads at most one row for the primary key; when there is none,
                            ' nothing is loaded and _isValid stays False.
                            If .Read() Then
                                _isValid = True
                                LoadProperty(_IdProperty, .GetInteger("LabourRateId"))
                                LoadProperty(_CodeProperty, .GetString("Code"))
                                LoadProperty(_DescriptionProperty, .GetString("Description"))
                                LoadProperty(_CostRateProperty, .GetDecimal("CostRate"))
                                LoadProperty(_ChargeRateProperty, .GetDecimal("ChargeRate"))
                                LoadProperty(_JobActiveProperty, .GetBoolean("JobActive"))
                                LoadProperty(_ServiceActiveProperty, .GetBoolean("ServiceActive"))
                                ' The two variable flags are loaded from differently named
                                ' columns, so any change to these column names must be made here.
                                LoadProperty(_ChargeVariableProperty, .GetBoolean("ChargeRateIsVariable"))
                                LoadProperty(_CostVariableProperty, .GetBoolean("CostRateIsVariable"))
                            End If
                        End With
                    End Using
                End Using
            End Using
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Read-only staff record whose labour rate and staff type are fetched on demand from IDs kept
    ''' during the fetch.
    ''' </summary>
    <Serializable()> Public NotInheritable Class StaffDetailInfo
        Inherits CalvefenReadOnlyBase(Of StaffDetailInfo)

#Region " Business Properties "

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c As StaffDetailInfo) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As StaffDetailInfo) c.Code)
        Public ReadOnly Property Code() As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _SalutationProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As StaffDetailInfo) c.Salutation)
        Public ReadOnly Property Salutation() As String
            Get
                Return GetProperty(_SalutationProperty)
            End Get
        End Property

        Private Shared ReadOnly _LastNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As StaffDetailInfo) c.LastName)
        Public ReadOnly Property LastName() As String
            Get
                Return GetProperty(_LastNameProperty)
            End Get
        End Property

        Private Shared ReadOnly _FirstNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As StaffDetailInfo) c.FirstName)
        Public ReadOnly Property FirstName() As String
            Get
                Return GetProperty(_FirstNameProperty)
            End Get
        End Property

        Private Shared ReadOnly _JobActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c As StaffDetailInfo) c.JobActive)
        Public ReadOnly Property JobActive() As Boolean
            Get
                Return GetProperty(_JobActiveProperty)
            End Get
        End Property

        Private Shared ReadOnly _ServiceActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c As StaffDetailInfo) c.ServiceActive)
        Public ReadOnly Property ServiceActive() As Boolean
            Get
                Return GetProperty(_ServiceActiveProperty)
            End Get
        End Property

        ''' <summary>
        ''' Set from the LabourRateId column during the fetch and used by the LabourRate getter on
        ''' its first call; it stays 0 if no row was read.
        ''' </summary>
        Private _LabourRateId As Integer

        Private Shared ReadOnly _LabourRateProperty As PropertyInfo(Of LabourRateDetailInfo) = RegisterProperty(Of LabourRateDetailInfo)(Function(c As StaffDetailInfo) c.LabourRate)
        Public ReadOnly Property LabourRate() As LabourRateDetailInfo
            Get
                ' The field does not exist until the first LoadProperty, so the rate is queried
                ' once per instance and later reads return the cached object.
                If Not FieldManager.FieldExists(_LabourRateProperty) Then
                    LoadProperty(_LabourRateProperty, LabourRateDetailInfo.GetObject(_LabourRateId))
                End If
                Return GetProperty(_LabourRateProperty)
            End Get
        End Property

        ''' <summary>
        ''' Set from the StaffTypeId column during the fetch and used by the StaffType getter on
        ''' first access.
        ''' </summary>
        Private _StaffTypeId As Integer

        Private Shared ReadOnly _StaffTypeProperty As PropertyInfo(Of StaffTypeDetailInfo) = RegisterProperty(Of StaffTypeDetailInfo)(Function(c As StaffDetailInfo) c.StaffType)
        Public ReadOnly Property StaffType() As StaffTypeDetailInfo
            Get
                ' Same on-demand pattern as LabourRate: the first read fetches the staff type by
                ' _StaffTypeId and caches it in the field manager.
                If Not FieldManager.FieldExists(_StaffTypeProperty) Then
                    LoadProperty(_StaffTypeProperty, StaffTypeDetailInfo.GetObject(_StaffTypeId))
                End If
                Return GetProperty(_StaffTypeProperty)
            End Get
        End Property

        Private Shared ReadOnly _PhysicalAddressProperty As PropertyInfo(Of AddressDetailInfo) = RegisterProperty(Of AddressDetailInfo)(Function(c As StaffDetailInfo) c.PhysicalAddress)
        ''' <summary>
        ''' DataPortal_Fetch already loads this field, so the lookup here runs only when the field
        ''' has not been loaded.
        ''' </summary>
        Public ReadOnly Property PhysicalAddress() As AddressDetailInfo
            Get
                If Not FieldManager.FieldExists(_PhysicalAddressProperty) Then
                    ' The address is looked up by this staff member's Id with the Physical address
                    ' type.
                    LoadProperty(_PhysicalAddressProperty, AddressDetailInfo.GetObject(Me.Id, Enumerations.AddressType.Physical))
                End If
                Return GetProperty(_PhysicalAddressProperty)
            End Get
        End Property

        Private Shared ReadOnly _TelephoneProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As StaffDetailInfo) c.Telephone)
        Public ReadOnly Property Telephone() As String
            Get
                Return GetProperty(_TelephoneProperty)
            End Get
        End Property

        Private Shared ReadOnly _MobileProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As StaffDetailInfo) c.Mobile)
        Public ReadOnly Property Mobile() As String
            Get
                Return GetProperty(_MobileProperty)
            End Get
        End Property

        Private Shared ReadOnly _EmailProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As StaffDetailInfo) c.Email)
        Public ReadOnly Property Email() As String
            Get
                Return GetProperty(_EmailProperty)
            End Get
        End Property

#End Region

#Region "Query Properties"

#End Region

#Region "Methods"

#End Region

#Region "Factory Methods"

        Private Sub New()
            ' require use of factory methods
        End Sub

        ''' <summary>
        ''' Stays False when no staff row matches the requested ID.
        ''' </summary>
        Private _isValid As Boolean = False
        Public ReadOnly Property IsValid() As Boolean
            Get
                Return _isValid
            End Get
        End Property

        ''' <summary>
        ''' Factory method. Retrieves a single Staff based on a 
        ''' provided unique ID.
        ''' </summary>
        ''' <param name="Id">A unique ID</param>
        ''' <returns>A populated <see cref="StaffDetailInfo">Staff Detail DTO</see></returns>
        Public Shared Function GetObject(Id As Integer) As StaffDetailInfo
            ' Routes through the DataPortal to DataPortal_Fetch; the returned object may be empty,
            ' and IsValid tells whether a row was found.
            Return DataPortal.Fetch(Of StaffDetailInfo)(New SingleCriteria(Of StaffDetailInfo, Integer)(Id))
        End Function

        ''' <summary>
        ''' Factory method. Retrieves a single Staff based on a 
        ''' provided unique code.
        ''' </summary>
        ''' <param name="code">A unique Code</param>
        ''' <returns>A populated <see cref="StaffDetailInfo">Staff Detail DTO</see></returns>
        Public Shared Function GetObject(code As String) As StaffDetailInfo
            ' Maps the code to a StaffId with a parameterised scalar query; an unknown code
            ' becomes ID 0 through GetValueOrDefault.
            Return GetObject(ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}
                                                  WHERE {2} = @Code", "StaffId", "[cm].[Staff]", "Code"), "@Code", code).GetValueOrDefault(0))
        End Function

        ''' <summary>
        ''' Data Portal Fetch Method. Used to retrieve a <see cref="StaffDetailInfo">Staff Detail DTO</see> based 
        ''' upon a Fetch operation initiated by the Data Portal.
        ''' </summary>
        ''' <param name="criteria">A <see cref="SingleCriteria"> Single Criteria</see> wrapper containing 
        ''' the primary key value of the requested Staff.</param>
        Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of StaffDetailInfo, Integer))

            Using CONN As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using CMD As SqlCommand = CONN.Connection.CreateCommand()
                    CMD.CommandType = CommandType.Text
                    CMD.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = {2}",
                             "[cm].[Staff]",
                             "StaffId",
                             "@StaffId")
                    CMD.Parameters.AddWithValue("@StaffId",
                                                criteria.Value)
                    Using DR As New ExtendedSafeDataReader(CMD.ExecuteReader())
                        With DR
                            ' With no matching row, nothing is loaded, and Id, _StaffTypeId and
                            ' _LabourRateId all stay 0.
                            If .Read() Then
                                _isValid = True

                                ' DR and the With shorthand refer to the same reader.
                                LoadProperty(_IdProperty, DR.GetInteger("StaffId"))
                                LoadProperty(_CodeProperty, DR.GetString("Code"))
                                LoadProperty(_SalutationProperty, DR.GetString("Salutation"))
                                LoadProperty(_LastNameProperty, DR.GetString("LastName"))
                                LoadProperty(_FirstNameProperty, DR.GetString("FirstName"))
                                LoadProperty(_TelephoneProperty, .GetString("Telephone"))
                                LoadProperty(_MobileProperty, .GetString("Mobile"))
                                LoadProperty(_EmailProperty, .GetString("Email"))
                                LoadProperty(_JobActiveProperty, .GetBoolean("JobActive"))
                                LoadProperty(_ServiceActiveProperty, .GetBoolean("ServiceActive"))
                                ' The IDs are kept in plain fields, not turned into objects here,
                                ' so the staff type and labour rate queries run only when those
                                ' properties are read.
                                _StaffTypeId = .GetInteger("StaffTypeId")
                                _LabourRateId = .GetInteger("LabourRateId")
                            End If
                        End With
                    End Using

                    ' Placed after the reader's Using block, so the staff reader is closed before
                    ' the address lookup runs. It runs even when no row was found, and in that
                    ' case it looks up the address for Id 0.
                    LoadProperty(_PhysicalAddressProperty, AddressDetailInfo.GetObject(Me.Id, Enumerations.AddressType.Physical))
                End Using
            End Using
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Lightweight staff summary for lists, filled from a reader that a parent has already
    ''' positioned on a row; it runs no query of its own.
    ''' </summary>
    <Serializable()> Public NotInheritable Class StaffInfo
        Inherits CalvefenReadOnlyBase(Of StaffInfo)

        Private _Id As Integer
        Private _Code As String
        ''' <summary>
        ''' Holds the first and last names joined by a space.
        ''' </summary>
        Private _Name As String
        ''' <summary>
        ''' Holds the StaffTypeId number, not a staff type object.
        ''' </summary>
        Private _StaffType As Integer
        Private _JobActive As Boolean
        Private _ServiceActive As Boolean

        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return _Id
            End Get
        End Property

        Public ReadOnly Property Code() As String
            Get
                Return _Code
            End Get
        End Property

        Public ReadOnly Property Name() As String
            Get
                Return _Name
            End Get
        End Property

        Public ReadOnly Property StaffType() As Integer
            Get
                Return _StaffType
            End Get
        End Property

        Public ReadOnly Property JobActive() As Boolean
            Get
                Return _JobActive
            End Get
        End Property

        Public ReadOnly Property ServiceActive() As Boolean
            Get
                Return _ServiceActive
            End Get
        End Property

#Region "Constructors"

        Private Sub New()
            'No Code
        End Sub

#End Region

#Region "Methods"

        ''' <summary>
        ''' Passes the reader to Child_Fetch through FetchChild. The caller must have called Read on
        ''' it already, because Child_Fetch only reads the current row.
        ''' </summary>
        Friend Shared Function GetObject(edr As ExtendedSafeDataReader) As StaffInfo
            Return DataPortal.FetchChild(Of StaffInfo)(edr)
        End Function

        Private Sub Child_Fetch(edr As ExtendedSafeDataReader)

            With edr
                _Id = .GetInteger("StaffId")
                _Code = .GetString("Code")
                ' For example, FirstName "A" and LastName "B" give "A B"; an empty first name
                ' still leaves the leading space, giving " B".
                _Name = String.Format("{0} {1}", .GetString("FirstName"), .GetString("LastName"))
                _JobActive = .GetBoolean("JobActive")
                _ServiceActive = .GetBoolean("ServiceActive")
                _StaffType = .GetInteger("StaffTypeId")
            End With

        End Sub

#End Region

    End Class

End Namespace
