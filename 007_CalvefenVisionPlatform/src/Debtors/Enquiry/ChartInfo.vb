' Read-only child object holding one customer's sales chart as a DataTable, filled from a stored
' procedure. GetObject runs the child data portal fetch, which records the id and loads the table.
' CanAccess asks the current principal whether this type may be accessed.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Debtors.Enquiry

<Serializable()> _
Public Class ChartInfo
    Inherits CalvefenReadOnlyBase(Of ChartInfo)

#Region " Properties "

    Private _id As Integer

    Public Overrides ReadOnly Property Id As Integer
        Get
            Return Me._id
        End Get
    End Property

    Public ReadOnly Property SalesChart As DataTable
        Get
            Return GetProperty(_SalesChartProperty)
        End Get
    End Property
    Private Shared ReadOnly _SalesChartProperty As PropertyInfo(Of DataTable) = RegisterProperty(Of DataTable)(Function(c) c.SalesChart)

#End Region

#Region " Factory Methods "

    Private Sub New()
        '' Prevent direct creation
    End Sub

    ''' <summary>
    ''' Friend together with the private constructor means instances come only through this child
    ''' fetch from inside the assembly.
    ''' </summary>
    Friend Shared Function GetObject(ID As Integer) As ChartInfo

        Return DataPortal.FetchChild(Of ChartInfo)(ID)

    End Function

    Public Shared Function CanAccess() As Boolean

        Dim Result As Boolean = False

        Result = Principal.CurrentPrincipal.CanAccessObject(GetType(ChartInfo).FullName)

        Return Result

    End Function

#End Region

#Region "Data Access"

    Private Sub Child_Fetch(Id As Integer)
        _id = Id

        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[dr].[getCustomerSalesChart]"
                cmd.Parameters.AddWithValue("@CustomerId", Id)
                ' The procedure is given the system date from the user default manager, not the
                ' current clock time.
                cmd.Parameters.AddWithValue("@SystemDate", UserDefaultManager.GetManager().CM.SystemDate)

                ' A fresh table is stored first so that the SalesChart getter returns it and Load
                ' fills that same instance, with OverwriteChanges replacing any matching rows.
                Call LoadProperty(_SalesChartProperty, New DataTable())
                Me.SalesChart.Load(cmd.ExecuteReader, LoadOption.OverwriteChanges)
                Return
            End Using
        End Using
    End Sub

#End Region

End Class
End Namespace
