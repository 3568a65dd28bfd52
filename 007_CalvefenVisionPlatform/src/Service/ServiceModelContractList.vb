' Editable child list of ServiceModelContract items owned by a ServiceModel. GetList either
' creates an empty list or fetches the model's contract rows, and AddNewCore adds blank items for
' binding. Child_Update passes the parent model's id to the base save so that each child is
' written under that model.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla
Imports Csla.Core
Imports System.Data.SqlClient

Namespace Service
    ''' <summary>
    ''' Service Model Contract Child List List
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class ServiceModelContractList
        Inherits CalvefenBusinessListBase(Of ServiceModelContractList, ServiceModelContract)

#Region " Constructor "
        ''' <summary>
        ''' Get Parent 
        ''' </summary>
        Friend Shadows ReadOnly Property RootParent() As ServiceModel
            Get
                ' Returns Nothing when the list has no parent or when the parent is not a
                ' ServiceModel.
                Return TryCast(MyBase.Parent, ServiceModel)
            End Get
        End Property


#End Region


#Region " New Item "
        Protected Overrides Function AddNewCore() As Object
            ' Creates the new child through ServiceModelContract's parameterless factory and adds
            ' it before returning it, so the caller receives the same instance that is already in
            ' the list.
            Dim item As ServiceModelContract = ServiceModelContract.GetObject()
            MyBase.Add(item)
            Return item
        End Function
#End Region

#Region " Factory Methods "
        Private Sub New()
            MyBase.New()
        End Sub

        Friend Shared Function GetList(ByVal ServiceModelId As Integer) As ServiceModelContractList
            ' Ids below 1, such as 0 for a model not yet saved, skip the query and give an empty
            ' new list; an id of 5 would fetch model 5's rows instead.
            If ServiceModelId < 1 Then Return DataPortal.CreateChild(Of ServiceModelContractList)()
            Return DataPortal.FetchChild(Of ServiceModelContractList)(ServiceModelId)
        End Function

        Friend Shared Function NewList() As ServiceModelContractList
            Return DataPortal.CreateChild(Of ServiceModelContractList)()
        End Function

        Private Sub Child_Create()
            MyBase.Child_Create()
        End Sub
#End Region

#Region " Data Access "

        Private Sub Child_Fetch(ByVal ServiceModelId As Integer)
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = _
                            String.Format("SELECT * " & vbNewLine & _
                                          "                              FROM {0} " & vbNewLine & _
                                          "                              WHERE {1} = @Id", _
                                          "[sv].[ServiceModelContract]", _
                                          "ServiceModelId")
                    cmd.Parameters.AddWithValue("@Id", ServiceModelId)

                    Using dr As ExtendedSafeDataReader = New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While dr.Read
                            Me.Add(ServiceModelContract.GetObject(dr))
                        End While
                    End Using
                End Using
            End Using
        End Sub

        Protected Overrides Sub Child_Update(ParamArray parameters As Object())
            ' The first parameter must be the owning ServiceModel. DirectCast throws if it is
            ' another type, and an empty parameter array throws on the index.
            MyBase.Child_Update(DirectCast(parameters(0), ServiceModel).Id)
        End Sub
#End Region

    End Class

End Namespace
