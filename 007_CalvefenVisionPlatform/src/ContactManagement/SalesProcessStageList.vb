' Holds the editable stages of one sales process as a child list. GetList either creates an empty
' list or fetches the parent's stages through a stored procedure. AddNew appends a stage of a
' given type and runs its rules. On save, Child_Update swaps its incoming parameters for the
' parent sales process's Id before calling the base update.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports System.Data
Imports System.Data.SqlClient

Namespace ContactManagement

<Serializable()>
Public Class SalesProcessStageList
    Inherits Core.CalvefenBusinessListBase(Of SalesProcessStageList, SalesProcessStage)

#Region "Parent reference"

    Friend ReadOnly Property RootParent() As SalesProcess
        Get
            ' Returns Nothing when there is no parent or the parent is not a SalesProcess.
            Return TryCast(Me.Parent, SalesProcess)
        End Get
    End Property

#End Region

#Region "Factory Methods"

    Public Function AddNew(ByVal StageType As Enumerations.StageType) As SalesProcessStage

        'static creation of new object for use in data binding
        Dim item As SalesProcessStage = DataPortal.CreateChild(Of SalesProcessStage)()
        item.StageType = StageType

        'Add to list of objects
        Me.Add(item)

        'Run the rules.
        item.CheckRules()

        'give listing back to UI
        Return item

    End Function

    Private Sub New()
        'require use of factory methods
    End Sub

    Friend Overloads Shared Function GetList(ByVal parentId As Integer) As SalesProcessStageList
        Dim result As SalesProcessStageList

        ' An id below 1, such as 0, skips the database and yields a new empty list. An id of 1 or
        ' more fetches that parent's stages.
        If parentId < 1 Then
            result = DataPortal.CreateChild(Of SalesProcessStageList)()
        Else
            result = DataPortal.FetchChild(Of SalesProcessStageList)(parentId)
        End If

        Return result
    End Function

    Private Overloads Sub Child_Fetch(ByVal ParentId As Integer)

        Using cm = Data.ConnectionManager.GetCompanyManager(Data.ConnectionManager.ConnectionType.Platform)
            Using cmd = cm.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[crm].[getSalesProcessStages]"

                cmd.Parameters.AddWithValue("@SalesProcessId", ParentId)

                Using edr = New Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                    While edr.Read
                        Me.Add(SalesProcessStage.GetObject(edr))
                    End While
                End Using
            End Using
        End Using

    End Sub

#End Region

#Region "Data access"

    Protected Overrides Sub Child_Update(ByVal ParamArray parameters() As Object)
        ' parameters(0) must be a SalesProcess, or CType throws. Only its Id is passed on.
        MyBase.Child_Update(New Object() {CType(parameters(0), SalesProcess).Id})
    End Sub

#End Region

End Class

End Namespace
