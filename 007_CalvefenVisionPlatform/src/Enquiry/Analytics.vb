Imports Calvefen.Vision.Platform.Core.Data

Namespace Enquiry
''' <summary>
''' Read-only base for analytics that expose one DataView. The type parameter is the derived class
''' itself, so the shared factory methods and the access check work on that concrete analytic.
''' </summary>
<Serializable()> _
Public MustInherit Class AnalyticBase(Of T As AnalyticBase(Of T))
    Inherits Csla.ReadOnlyBase(Of T)
    Implements IAnalytics, IInvalidateViewData, IDisposable

    ''' <summary>
    ''' Shared property key for the fetched view. The Data getter, InvalidateData and each derived
    ''' DataPortal_Fetch all read or load through this one key.
    ''' </summary>
    Protected Shared ReadOnly _DataProperty As Csla.PropertyInfo(Of DataView)

    Protected Sub New()
    End Sub

    ''' <summary>
    ''' Returns whatever view the last fetch loaded, or Nothing once InvalidateData or Dispose has
    ''' cleared it.
    ''' </summary>
    Public ReadOnly Property Data() As DataView Implements IAnalytics.Data
        Get
            Return GetProperty(Of DataView)(_DataProperty)
        End Get
    End Property

    ''' <summary>
    ''' Dispose only drops the view reference through InvalidateData; connections are already closed
    ''' by the Using blocks in each fetch.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        InvalidateData()
    End Sub

    ''' <summary>
    ''' Loading Nothing releases the view and its table, and Data returns Nothing until a new object
    ''' is fetched.
    ''' </summary>
    Public Sub InvalidateData() Implements IInvalidateViewData.InvalidateData
        LoadProperty(Of DataView)(_DataProperty, Nothing)
    End Sub

    ''' <summary>
    ''' The access check runs before the fetch starts, so an unauthorised caller gets a
    ''' SecurityException at once and the callback is never invoked. prefilterCritieraSQL is passed
    ''' to the data portal as the fetch criteria.
    ''' </summary>
    Public Shared Sub GetObjectAsync(ByVal prefilterCritieraSQL As String, ByVal callback As EventHandler(Of Csla.DataPortalResult(Of T)))
        If Not CanAccess() Then
            Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Access", GetType(T).Name))
        End If
        Csla.DataPortal.BeginFetch(Of T)(prefilterCritieraSQL, callback)
    End Sub

    ''' <summary>
    ''' Same access check as the overload above, but starts the fetch with no criteria.
    ''' </summary>
    Public Shared Sub GetObjectAsync(ByVal callback As EventHandler(Of Csla.DataPortalResult(Of T)))
        If Not CanAccess() Then
            Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Access", GetType(T).Name))
        End If
        Csla.DataPortal.BeginFetch(Of T)(callback)
    End Sub

    ''' <summary>
    ''' Permission is looked up by the full name of the derived class, so each analytic is granted
    ''' or refused separately.
    ''' </summary>
    Public Shared Function CanAccess() As Boolean
        Return Security.Principal.CurrentPrincipal().CanAccessObject(GetType(T).FullName)
    End Function

End Class
End Namespace

Namespace Enquiry.IC
''' <summary>
''' Analytic whose view holds the rows returned by the [ic].[getProductQuantityAnalytic] stored
''' procedure.
''' </summary>
<Serializable()> _
Public Class InventoryQuantityAnalytic
    Inherits AnalyticBase(Of InventoryQuantityAnalytic)

#Region " Factory Methods "
    ''' <summary>
    ''' Private constructor, so callers obtain instances through GetObjectAsync and the data portal.
    ''' </summary>
    Private Sub New()
    End Sub
#End Region

#Region " Data Access "
    ''' <summary>
    ''' Runs against the platform connection and loads the result into a fresh table wrapped in a
    ''' new view.
    ''' </summary>
    Private Sub DataPortal_Fetch()

        ' Create an instance of the connection manager and enclose all processing in a using block to ensure
        ' that the connection is closed and disposed.
        Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            ' ConnectionManager.CreateAnalyticCommand supplies the command already bound to the
            ' connection; here only its type and text are set.
            Using cmd As SqlClient.SqlCommand = ConnectionManager.CreateAnalyticCommand(cm.Connection)
                cmd.CommandType = CommandType.StoredProcedure
                ' The new empty view must be loaded into the property before Data.Table is used
                ' below, otherwise Data is Nothing. Loading with OverwriteChanges takes the column
                ' schema straight from the reader.
                cmd.CommandText = "[ic].[getProductQuantityAnalytic]"


                ' Initialise the ProductQuantityAnalyticList
                LoadProperty(AnalyticBase(Of InventoryQuantityAnalytic)._DataProperty, _
                             New DataView(New DataTable))

                '' Read the data from the SQL Record
                Data.Table.Load(cmd.ExecuteReader, LoadOption.OverwriteChanges)
            End Using
        End Using
    End Sub
#End Region

End Class

''' <summary>
''' Analytic whose view holds every row of [ic].[InventorySalesAnalytic], read with a plain text
''' query.
''' </summary>
<Serializable()> _
Public Class InventorySalesAnalytic
    Inherits AnalyticBase(Of InventorySalesAnalytic)

#Region " Factory Methods "
    ''' <summary>
    ''' Private constructor, so instances come only through the data portal.
    ''' </summary>
    Private Sub New()
    End Sub
#End Region

#Region " Data Access "
    Private Sub DataPortal_Fetch()

        ' Create an instance of the connection manager and enclose all processing in a using block to ensure
        ' that the connection is closed and disposed.
        Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlClient.SqlCommand = ConnectionManager.CreateAnalyticCommand(cm.Connection)
                cmd.CommandType = CommandType.Text
                ' The query selects all columns, so the table's columns follow whatever the
                ' database object returns.
                cmd.CommandText = String.Format("SELECT * FROM {0}", _
                                                "[ic].[InventorySalesAnalytic]")


                ' Initialise the vInventorySalesAnalyticList
                LoadProperty(AnalyticBase(Of InventorySalesAnalytic)._DataProperty, _
                             New DataView(New DataTable))

                '' Read the data from the SQL Record
                Data.Table.Load(cmd.ExecuteReader, LoadOption.OverwriteChanges)
            End Using
        End Using
    End Sub
#End Region

End Class
End Namespace
