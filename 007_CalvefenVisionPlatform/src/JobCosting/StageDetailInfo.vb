' A read-only business object that loads one job-costing stage row, either by its integer key or
' by its code through a scalar lookup that first resolves the key. The fetch fills the code,
' description and active flag directly. It keeps four ledger account ids in private fields, and
' each matching AccountDetailInfo is fetched through AccountDetailInfo.GetObject only when its
' property is first read. IsValid records whether the fetch found a row.
Imports Csla
Imports System.Data.SqlClient
Imports System.Reflection
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.GeneralLedger
Imports System.ComponentModel.DataAnnotations

Namespace JobCosting
    <Serializable()> _
    Public NotInheritable Class StageDetailInfo
        Inherits CalvefenReadOnlyBase(Of StageDetailInfo)

        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

        Public ReadOnly Property Code As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
        End Property
        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)

        Public ReadOnly Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)

        ''' <summary>
        ''' Set only by DataPortal_Fetch; the SalesControl getter turns this id into an account
        ''' object on first access.
        ''' </summary>
        Private _SalesControlID As Integer
        Public ReadOnly Property SalesControl As AccountDetailInfo
            Get
                ' FieldExists stays false until LoadProperty runs, so the account is fetched once
                ' per object and then served from the field manager; if no stage row was read, the
                ' id is still 0 and GetObject(0) is what gets requested.
                If Not FieldManager.FieldExists(_SalesControlProperty) Then
                    LoadProperty(_SalesControlProperty, AccountDetailInfo.GetObject(_SalesControlID))
                End If
                Return GetProperty(_SalesControlProperty)
            End Get
        End Property
        Private Shared ReadOnly _SalesControlProperty As PropertyInfo(Of AccountDetailInfo) = RegisterProperty(Of AccountDetailInfo)(Function(c) c.SalesControl)

        Private _PurchasesControlID As Integer
        Public ReadOnly Property PurchasesControl As AccountDetailInfo
            Get
                ' Same lazy pattern as SalesControl, keyed by the purchases account id read in the
                ' fetch.
                If Not FieldManager.FieldExists(_PurchasesControlProperty) Then
                    LoadProperty(_PurchasesControlProperty, AccountDetailInfo.GetObject(_PurchasesControlID))
                End If
                Return GetProperty(_PurchasesControlProperty)
            End Get
        End Property
        Private Shared ReadOnly _PurchasesControlProperty As PropertyInfo(Of AccountDetailInfo) = RegisterProperty(Of AccountDetailInfo)(Function(c) c.PurchasesControl)

        Private _ClosingWorkInProgressControlID As Integer
        Public ReadOnly Property ClosingWorkInProgressControl As AccountDetailInfo
            Get
                ' Same lazy pattern, keyed by the id read from the ClosingWIPAccountId column.
                If Not FieldManager.FieldExists(_ClosingWorkInProgressControlProperty) Then
                    LoadProperty(_ClosingWorkInProgressControlProperty, AccountDetailInfo.GetObject(_ClosingWorkInProgressControlID))
                End If
                Return GetProperty(_ClosingWorkInProgressControlProperty)
            End Get
        End Property
        Private Shared ReadOnly _ClosingWorkInProgressControlProperty As PropertyInfo(Of AccountDetailInfo) = RegisterProperty(Of AccountDetailInfo)(Function(c) c.ClosingWorkInProgressControl)

        Private _WorkInProgressControlID As Integer
        Public ReadOnly Property WorkInProgressControl As AccountDetailInfo
            Get
                ' Same lazy pattern, keyed by the id read from the BalanceSheetWIPAccountId
                ' column.
                If Not FieldManager.FieldExists(_WorkInProgressControlProperty) Then
                    LoadProperty(_WorkInProgressControlProperty, AccountDetailInfo.GetObject(_WorkInProgressControlID))
                End If
                Return GetProperty(_WorkInProgressControlProperty)
            End Get
        End Property
        Private Shared ReadOnly _WorkInProgressControlProperty As PropertyInfo(Of AccountDetailInfo) = RegisterProperty(Of AccountDetailInfo)(Function(c) c.WorkInProgressControl)

        Public ReadOnly Property Active As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
        End Property
        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)

        ''' <summary>
        ''' Starts False and is set True only when the fetch reads a row, so an unmatched id or code
        ''' leaves it False.
        ''' </summary>
        Private _isValid As Boolean = False
        Public ReadOnly Property IsValid As Boolean
            Get
                Return _isValid
            End Get
        End Property

        ''' <summary>
        ''' Private so instances come only from the GetObject factories through the data portal.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Creates and loads a <see cref="StageDetailInfo"/> object based on the given <paramref name="Id" />
        ''' </summary>
        Public Shared Function GetObject(Id As Integer) As StageDetailInfo
            ' The SingleCriteria type selects the DataPortal_Fetch overload below, which receives
            ' the Id as criteria.Value.
            Return DataPortal.Fetch(Of StageDetailInfo)(New SingleCriteria(Of StageDetailInfo, Integer)(Id))
        End Function

        ''' <summary>
        ''' Creates and loads a <see cref="StageDetailInfo"/> object based on the given <paramref name="code" />
        ''' </summary>
        Public Shared Function GetObject(code As String) As StageDetailInfo
            ' When no stage has the code, the scalar comes back as Nothing and GetValueOrDefault
            ' maps it to 0. For example, an unknown code gives GetObject(0); unless a stage row
            ' has id 0, that returns an object whose IsValid is False.
            Return GetObject(ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}" & vbCrLf & "                                                    WHERE {2} = @Code", "StageId", "[jc].[Stage]", "Code"), "@Code", code).GetValueOrDefault(0))
        End Function

        Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of StageDetailInfo, Integer))
            ' The nested Using blocks dispose the reader, then the command, then the connection
            ' manager, even if a read throws.
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text

                    cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @StageId", "[jc].[Stage]", "StageId")
                    ' The key goes in as a parameter, not concatenated into the SQL text.
                    cmd.Parameters.AddWithValue("@StageId", criteria.Value)

                    Using reader As New ExtendedSafeDataReader(cmd.ExecuteReader())
                        With reader
                            ' Only the first returned row is used; with no row, nothing is loaded
                            ' and the properties stay at their defaults.
                            If .Read Then
                                _isValid = True
                                ' Only the ids are kept here, so no account query runs during the
                                ' fetch. Column names differ from property names:
                                ' ClosingWIPAccountId feeds ClosingWorkInProgressControl and
                                ' BalanceSheetWIPAccountId feeds WorkInProgressControl.
                                _SalesControlID = .GetInteger("SalesAccountId")
                                _PurchasesControlID = .GetInteger("PurchasesAccountId")
                                _ClosingWorkInProgressControlID = .GetInteger("ClosingWIPAccountId")
                                _WorkInProgressControlID = .GetInteger("BalanceSheetWIPAccountId")

                                ' LoadProperty stores values on this read-only object without
                                ' going through authorization checks, which is how the getters'
                                ' backing fields get filled.
                                LoadProperty(_IdProperty, .GetInteger("StageId"))
                                LoadProperty(_CodeProperty, .GetString("Code"))
                                LoadProperty(_DescriptionProperty, .GetString("Description"))
                                LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                            End If
                        End With
                    End Using
                End Using
            End Using
        End Sub

    End Class
End Namespace
