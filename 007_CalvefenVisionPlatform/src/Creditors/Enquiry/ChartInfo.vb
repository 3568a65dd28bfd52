' Loads a supplier's purchases chart as a plain DataTable, fetched as a child object through the
' data portal. GetObject passes the supplier id to Child_Fetch, which stores it and fills the
' table from the getSupplierPurchaseChart stored procedure using that id and the user's system
' date. The object is read-only after loading, and CanAccess lets callers check the current
' principal's rights before asking for it.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla
Imports Csla.Data

Namespace Creditors.Enquiry
    <Serializable()>
    Public Class ChartInfo
        Inherits CalvefenReadOnlyBase(Of ChartInfo)

#Region " Factory Methods "

        Public Shared Function CanAccess() As Boolean
            Return Security.Principal.CurrentPrincipal.CanAccessObject(GetType(ChartInfo).FullName)
        End Function

#End Region


#Region " Attributes "

        Private _Id As Integer
        Private Shared ReadOnly _PurchasesChartProperty As PropertyInfo(Of DataTable) = RegisterProperty(Of DataTable)(Function(c) c.PurchasesChart)

#End Region

#Region " Properties "

        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return _Id
            End Get
        End Property

        Public ReadOnly Property PurchasesChart() As DataTable
            Get
                Return MyBase.GetProperty(_PurchasesChartProperty)
            End Get
        End Property

#End Region

#Region " Factory Methods "

        Private Sub New()
            ' prevent direct creation
        End Sub

        ''' <summary>
        ''' Friend, so only code in this assembly can request the chart; FetchChild runs Child_Fetch
        ''' with the id.
        ''' </summary>
        Friend Shared Function GetObject(Id As Integer) As ChartInfo
            Return DataPortal.FetchChild(Of ChartInfo)(Id)
        End Function

        Private Sub Child_Fetch(id As Integer)
            _Id = id
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmdCheck = cm.Connection.CreateCommand
                    cmdCheck.CommandType = CommandType.StoredProcedure
                    cmdCheck.CommandText = "[cr].[getSupplierPurchaseChart]"
                    cmdCheck.Parameters.AddWithValue("@SupplierId", id)
                    cmdCheck.Parameters.AddWithValue("@SystemDate", Common.UserDefaultManager.GetManager.CM.SystemDate)

                    ' An empty table has to be loaded first because PurchasesChart returns the
                    ' stored value, which would otherwise be Nothing; Load then fills that same
                    ' table's columns and rows.
                    MyBase.LoadProperty(_PurchasesChartProperty, New DataTable)
                    PurchasesChart.Load(cmdCheck.ExecuteReader, LoadOption.OverwriteChanges)

                End Using
            End Using
        End Sub

#End Region

    End Class
End Namespace
