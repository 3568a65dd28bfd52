' Loads an account's movement chart data into a DataTable by calling gl.getAccountMovementChart
' for the user's default financial year and the year before it. GetObject goes through the CSLA
' child data portal to Child_Fetch, which records the account id and fills the table. CanAccess
' lets callers check read permission against the principal before fetching.
Imports Csla
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Common
Imports System.data

Namespace GeneralLedger.Enquiry

    <Serializable()>
    Public Class ChartInfo
        Inherits CalvefenReadOnlyBase(Of ChartInfo)

#Region " Business Methods "

        ''' <summary>
        ''' Kept in a plain field that only Child_Fetch sets, rather than in a registered property.
        ''' </summary>
        Private _Id As Integer
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return _Id
            End Get
        End Property

        Private Shared ReadOnly _BalanceChartProperty As PropertyInfo(Of DataTable) = RegisterProperty(Of DataTable)(Function(c) c.BalanceChart)
        Public ReadOnly Property BalanceChart() As DataTable
            Get
                Return GetProperty(_BalanceChartProperty)
            End Get
        End Property

#End Region

#Region " Authorisation Rules "

        ''' <summary>
        ''' Can the current user access (Read) this object
        ''' </summary>
        Public Shared Function CanAccess() As Boolean
            Return Security.Principal.CurrentPrincipal.CanAccessObject(GetType(ChartInfo).FullName)
        End Function

#End Region

#Region " Factory Methods "

        Private Sub New()
            ' Require use of Factory methods
        End Sub

        Friend Shared Function GetObject(ByVal Id As Integer) As ChartInfo
            Return DataPortal.FetchChild(Of ChartInfo)(Id)
        End Function

        Private Sub Child_Fetch(ByVal Id As Integer)
            _Id = Id
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = cm.Connection.CreateCommand()
                    cmd.CommandText = "[gl].[getAccountMovementChart]"
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.Parameters.AddWithValue("@AccountId", Id)
                    cmd.Parameters.AddWithValue("@CurrentYear", UserDefaultManager.GetManager.CM.FinancialYear)
                    ' The previous year is derived by subtracting one, so a default financial year
                    ' of 5 sends 5 and 4.
                    cmd.Parameters.AddWithValue("@LastYear", UserDefaultManager.GetManager.CM.FinancialYear - 1)

                    ' An empty table is stored first because BalanceChart reads the managed field.
                    ' Load then builds the columns from the reader's schema and adds its rows,
                    ' overwriting any matching rows already present.
                    LoadProperty(_BalanceChartProperty, New DataTable)
                    BalanceChart.Load(cmd.ExecuteReader, LoadOption.OverwriteChanges)

                End Using
            End Using

        End Sub

#End Region

    End Class

End Namespace
