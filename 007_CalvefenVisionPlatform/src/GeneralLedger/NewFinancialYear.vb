' Prepares and performs the roll-over to a new general ledger financial year. GetObject checks
' access and creates the object. DataPortal_Create then loads defaults from the output parameters
' of [gl].[NewFinancialYearDefaults]: whether rolling is allowed, the period count, the current
' and warning year descriptions, and a proposed new description. After NumberOfPeriods and
' YearDescription are edited, saving runs DataPortal_Insert, which calls [gl].[RollFinancialYear]
' inside a transaction and logs the new year id. The object is never fetched, and both its own Id
' and its lock Id are the constant 1.
Imports System.Security
Imports Csla
Imports Calvefen.Vision.Platform.Validation.CommonRules
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Extensions

Namespace GeneralLedger
<Serializable()> _
Public Class NewFinancialYear
    Inherits CalvefenGeneralBusinessBase(Of NewFinancialYear)
    Implements ILockableObject

#Region " Properties "

    ''' <summary>
    ''' Always 1. No stored id is loaded, and the new year's id from DataPortal_Insert is not
    ''' written back to this property.
    ''' </summary>
    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return 1
        End Get
    End Property

    Private Shared ReadOnly _NumberOfPeriodsProperty As PropertyInfo(Of Integer) = _
    RegisterProperty(Of Integer)(Function(c) c.NumberOfPeriods)
    <Range(12, 13)> _
    Public Property NumberOfPeriods() As Integer
        Get
            Return GetProperty(_NumberOfPeriodsProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_NumberOfPeriodsProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _YearDescriptionProperty As PropertyInfo(Of String) = _
    RegisterProperty(Of String)(Function(c) c.YearDescription)
    ''' <summary>
    ''' Must be non-empty and at most 25 characters. The rule added in AddBusinessRules also rejects
    ''' a value already present in the Description column of [gl].[Year].
    ''' </summary>
    <Required()> _
    <StringLength(25)> _
        Public Property YearDescription() As String
        Get
            Return GetProperty(_YearDescriptionProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_YearDescriptionProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _CanRollFinancialYearProperty As PropertyInfo(Of Boolean) = _
    RegisterProperty(Of Boolean)(Function(c) c.CanRollFinancialYear)
    ''' <summary>
    ''' Specifies if the current financial year has ended setting
    ''' </summary>
    Public ReadOnly Property CanRollFinancialYear() As Boolean
        Get
            Return GetProperty(_CanRollFinancialYearProperty)
        End Get
    End Property

    Private Shared ReadOnly _CurrentFinancialYearDescriptionProperty As PropertyInfo(Of String) = _
    RegisterProperty(Of String)(Function(c) c.CurrentFinancialYearDescription)
    ''' <summary>
    ''' Next financial year descriptions
    ''' </summary>
    Public ReadOnly Property CurrentFinancialYearDescription() As String
        Get
            Return GetProperty(_CurrentFinancialYearDescriptionProperty)
        End Get
    End Property

    Private Shared ReadOnly _WarningFinancialYearDescriptionProperty As PropertyInfo(Of String) = _
    RegisterProperty(Of String)(Function(c) c.WarningFinancialYearDescriptionProperty)
    ''' <summary>
    ''' Next financial year descriptions when the user is trying to roll year when there is no 
    ''' current year closed.
    ''' </summary>
    Public ReadOnly Property WarningFinancialYearDescriptionProperty() As String
        Get
            Return GetProperty(_WarningFinancialYearDescriptionProperty)
        End Get
    End Property

#End Region ' Properties

#Region " Validation Rules "

    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()
        ' Checks YearDescription against the Description column of [gl].[Year] and is registered
        ' with priority 5.
        ValidationRules.AddRule(Of Object, NoDuplicatesAllowedArgs)(AddressOf NoDuplicatesAllowed, New NoDuplicatesAllowedArgs(_YearDescriptionProperty, "[gl].[Year]", "Description", String.Empty, Nothing), 5)
    End Sub

#End Region

#Region " Factory Methods "

    Private Sub New()
        MyBase.New()
    End Sub

    Public Shared Function GetObject() As NewFinancialYear
        'return object if user has permission to edit business type object.
        If CanAccess() Then
            ' DataPortal.Create runs DataPortal_Create, so the returned object already holds the
            ' database defaults.
            Return DataPortal.Create(Of NewFinancialYear)()
        Else
            ' Thrown instead of returning Nothing when CanAccess is False. The message always
            ' names the Edit action.
            Throw New SecurityException(String.Format("User not authorised to {0} a {1}", _
                                             "Edit", GetType(NewFinancialYear).Name))
        End If
    End Function

    Protected Overrides Sub DataPortal_Create()

        'get the defaults for the first record
        Using cn As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = cn.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure

                cmd.CommandText = "[gl].[NewFinancialYearDefaults]"

                ' Every value comes back through output parameters; the procedure is given no
                ' inputs.
                Dim canRollPeriod = cmd.Parameters.Add("@CanRollPeriod", SqlDbType.Bit)
                canRollPeriod.Direction = ParameterDirection.Output

                Dim periodsParameter = cmd.Parameters.Add("@NumberOfPeriods", SqlDbType.Int)
                periodsParameter.Direction = ParameterDirection.Output

                Dim currentYearDescription = cmd.Parameters.Add("@CurrentYearDescription", SqlDbType.NVarChar, 25)
                currentYearDescription.Direction = ParameterDirection.Output

                Dim warningYearDescription = cmd.Parameters.Add("@WarningYearDescription", SqlDbType.NVarChar, 25)
                warningYearDescription.Direction = ParameterDirection.Output

                ' The proposed new description is capped at 9 characters here, narrower than the
                ' 25 that the YearDescription rule allows for edited input.
                Dim newYearDescription = cmd.Parameters.Add("@NewYearDescription", SqlDbType.NVarChar, 9)
                newYearDescription.Direction = ParameterDirection.Output

                cmd.ExecuteNonQuery()

                ' Convert.ToBoolean and Convert.ToInt32 throw if the procedure leaves these
                ' outputs as DBNull. The description outputs below become empty strings in that
                ' case, because DBNull.ToString returns an empty string.
                LoadProperty(_CanRollFinancialYearProperty, Convert.ToBoolean(canRollPeriod.Value))
                LoadProperty(_NumberOfPeriodsProperty, Convert.ToInt32(periodsParameter.Value))
                LoadProperty(_CurrentFinancialYearDescriptionProperty, currentYearDescription.Value.ToString)
                LoadProperty(_WarningFinancialYearDescriptionProperty, warningYearDescription.Value.ToString)
                LoadProperty(_YearDescriptionProperty, newYearDescription.Value.ToString)

            End Using
        End Using

        ' The base call comes after the loads, so it runs against the loaded defaults.
        MyBase.DataPortal_Create()
    End Sub

    ''' <summary>
    ''' Fetching is unsupported; an instance exists only through DataPortal_Create.
    ''' </summary>
    Private Sub DataPortal_Fetch()
        Throw New NotImplementedException("Cannot Fetch this object")
    End Sub

#End Region

#Region " Data Access "

    ''' <summary>
    ''' The TransactionScope timeout and the command timeout are both 600 seconds. The roll-over
    ''' procedure therefore runs inside one transaction that is abandoned if it takes longer than
    ''' that.
    ''' </summary>
    <Transactional(TransactionalTypes.TransactionScope, 600)> _
    Protected Overrides Sub DataPortal_Insert()
        'Need to assign ID as it is used as the process number in the job queue.
        Using cn As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = cn.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[gl].[RollFinancialYear]"
                cmd.CommandTimeout = 600

                ' Sent as 0 and read back after execution; the procedure supplies the new year's
                ' id through this InputOutput parameter.
                Dim newYearId = cmd.Parameters.AddWithValue("@NewYearId", 0)
                newYearId.Direction = ParameterDirection.InputOutput
                cmd.Parameters.AddWithValue("@NumberOfPeriods", Me.NumberOfPeriods)
                cmd.Parameters.AddWithValue("@YearDescription", Me.YearDescription)
                cmd.Parameters.AddWithValue("@ApplicationKey", "Vision453609U")

                ' The log entry uses the returned id and is written after the procedure completes,
                ' while still inside the transaction scope.
                cmd.ExecuteNonQuery()
                'Log the process
                ApplicationLog.WriteEntry(Convert.ToInt32(newYearId.Value), Me.GetType, ApplicationLogAction.Process)
            End Using
        End Using

    End Sub

#End Region

#Region "Locks"
    ''' <summary>
    ''' Private implementation of ILockableObject. With this fixed description and the fixed Id of 1
    ''' below, every instance presents the same lock identity.
    ''' </summary>
    Private ReadOnly Property Description() As String Implements ILockableObject.Description
        Get
            Return "New Financial Year"
        End Get
    End Property

    ''' <summary>
    ''' Named Id1 because the public overridden Id already uses the name Id. It implements
    ''' ILockableObject.Id and also returns 1.
    ''' </summary>
    Private ReadOnly Property Id1() As Integer Implements ILockableObject.Id
        Get
            Return 1
        End Get
    End Property
#End Region

End Class
End Namespace
