' Fetches one product's sales chart as a read-only child object holding a DataTable filled from a
' stored procedure. GetObject sends the id through the data portal to Child_Fetch. Child_Fetch
' keeps the id, runs the procedure with that id and the current system date, and loads the
' returned rows into SalesChart.
Imports Csla

Namespace Inventory.Enquiry

    <Serializable()> _
    Public Class ChartInfo
        Inherits Core.CalvefenReadOnlyBase(Of ChartInfo)

#Region " Properties Definition "

        ''' <summary>
        ''' Held in a plain field rather than a registered property, and set only by Child_Fetch.
        ''' </summary>
        Private _Id As Integer
        Private Shared ReadOnly _SalesChartProperty As PropertyInfo(Of DataTable) = RegisterProperty(Of DataTable)(Function(c) c.SalesChart)

#End Region

#Region " Properties "

        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return _Id
            End Get
        End Property

        Public ReadOnly Property SalesChart() As DataTable
            Get
                Return GetProperty(_SalesChartProperty)
            End Get
        End Property

#End Region

#Region " Helper Methods "

        Public Shared Function CanAccess() As Boolean
            ' Checks access against the current principal using the type's full name.
            Return Security.Principal.CurrentPrincipal.CanAccessObject(GetType(ChartInfo).FullName)
        End Function

#End Region

#Region " Shared Methods "

        Private Sub New()

        End Sub

        Friend Shared Function GetObject(ByVal Id As Integer) As Enquiry.ChartInfo
            Return DataPortal.FetchChild(Of ChartInfo)(Id)
        End Function

#End Region

#Region " Data Access "

        Private Sub Child_Fetch(ByVal Id As Integer)
            _Id = Id
            Using cnn As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = Calvefen.Vision.Platform.Core.Data.ConnectionManager.GetCompanyManager(Calvefen.Vision.Platform.Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = cnn.Connection.CreateCommand
                    With cmd
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "[ic].[getProductSalesChart]"
                        .Parameters.AddWithValue("@ProductId", Id)
                        .Parameters.AddWithValue("@SystemDate", Common.UserDefaultManager.GetManager.CM.SystemDate)
                        ' SalesChart returns whatever the registered property holds, so a new
                        ' table must be loaded first, or the Load call below would have no table
                        ' to fill.
                        LoadProperty(_SalesChartProperty, New DataTable)
                        SalesChart.Load(.ExecuteReader, LoadOption.OverwriteChanges)
                    End With
                End Using
            End Using
        End Sub

#End Region

    End Class

End Namespace
