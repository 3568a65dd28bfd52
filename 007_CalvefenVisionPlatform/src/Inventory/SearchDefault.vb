Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Security
Imports System.Data.SqlClient
Imports System.Data

Namespace Inventory

    ''' <summary>
    ''' Editable child object for one row of [ic].[SearchDefault]. A parent loads it from a reader
    ''' through GetObject and saves it through Child_Update, which also clears the default-search
    ''' cache.
    ''' </summary>
    <Serializable()>
    Public Class SearchDefault
        Inherits CalvefenGeneralBusinessBase(Of SearchDefault)

#Region " Business Properties & Methods "

#Region " Property Getters & Setters "
#Region " 'Static' Field declarations "

#Region " Id "
        ''' <summary>
        ''' Id is loaded only from the SearchDefaultId column. There is no setter and no create
        ''' method here, so only fetched rows carry a meaningful id.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Int32
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property
#End Region ' Id Field

#Region " Type "
        ''' <summary>
        ''' Type cannot be changed after load: CanWriteProperty refuses it, so the setter's
        ''' SetProperty call fails the authorization check.
        ''' </summary>
        Private Shared _TypeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Type)
        Public Property Type() As String
            Get
                Return GetProperty(_TypeProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_TypeProperty, value)
            End Set
        End Property
#End Region ' Type Field

#Region "Priority"
        ''' <summary>
        ''' Priority controls ordering. SearchDefaultInfoList sorts rows by this column in ascending
        ''' order.
        ''' </summary>
        Private Shared _PriorityProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Priority)
        Public Property [Priority]() As Integer
            Get
                Return GetProperty(_PriorityProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_PriorityProperty, value)
            End Set
        End Property

#End Region

#Region "IsActive"

        Private Shared _IsActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsActive)
        Public Property IsActive() As Boolean
            Get
                Return GetProperty(_IsActiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IsActiveProperty, value)
            End Set
        End Property

#End Region
#End Region ' 'Static' Field declarations 
#End Region ' Property Getters & Setters 

#End Region ' Business Properties & Methods 

#Region " Authorization Rules "

        ''' <summary>
        ''' Compares against the registered property name. Only Type is blocked; every other
        ''' property defers to the base authorization rules.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            If propertyName.Equals(_TypeProperty.Name) Then
                Return False
            End If
            Return MyBase.CanWriteProperty(propertyName)
        End Function

#End Region ' Authorization Rules 

#Region " Factory Methods "

        ''' <summary>
        ''' Private, so instances come only from GetObject. Turning off IEditableObject means
        ''' binding does not trigger BeginEdit, CancelEdit or EndEdit snapshots.
        ''' </summary>
        Private Sub New()
            ' require use of factory methods
            'Disable the Begin, Cancel and End Edit methods
            'against this object, to improve performance
            DisableIEditableObject = True
        End Sub

        ''' <summary>
        ''' Called by a parent while reading rows. FetchChild runs Child_Fetch on the reader's
        ''' current row, so the reader must already be positioned on it.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As SearchDefault
            Return DataPortal.FetchChild(Of SearchDefault)(edr)
        End Function
#End Region ' Factory Methods 

#Region " Data Access "

#Region " Fetch "

        ''' <summary>
        ''' Loads values without running rules or marking the object dirty, so a fetched item starts
        ''' unchanged.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                LoadProperty(_IdProperty, .GetInteger("SearchDefaultId"))
                LoadProperty(_TypeProperty, .GetString("Type"))
                LoadProperty(_PriorityProperty, .GetInteger("Priority"))
                LoadProperty(_IsActiveProperty, .GetInteger("IsActive"))
            End With
        End Sub

#End Region ' Fetch 

#Region " Insert / Update "

        ''' <summary>
        ''' Every save goes through [ic].[mergeSearchDefault], with all four fields sent and Id as
        ''' the key. The cache is cleared only after ExecuteNonQuery succeeds; if the procedure
        ''' throws, the old cache is kept.
        ''' </summary>
        Private Sub Child_Update()

            Using ctx As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using command = ctx.Connection.CreateCommand()
                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "[ic].[mergeSearchDefault]"

                    With command.Parameters
                        .AddWithValue("@SearchDefaultId", Id)
                        .AddWithValue("@Type", Type)
                        .AddWithValue("@Priority", [Priority])
                        .AddWithValue("@IsActive", IsActive())
                    End With
                    ' Runs the merge with the four values; no output parameters are read back.
                    command.ExecuteNonQuery()
                End Using
            End Using
            ' reset cache
            DefaultManager.GetManager().IC.DefaultSearch.InvalidateCache()

        End Sub

#End Region ' Insert / Update 

#End Region ' Data Access 

    End Class

End Namespace
