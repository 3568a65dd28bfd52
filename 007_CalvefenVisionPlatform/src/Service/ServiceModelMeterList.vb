' Editable child collection of the meters that belong to a ServiceModel parent. GetList chooses
' between an empty new list and a fetch of saved rows. Child_Fetch reads the same expanded view as
' the read-only detail list but builds editable ServiceModelMeter objects. On save, Child_Update
' expects the owning ServiceModel as its first argument and passes only its Id on to the base
' update, which hands it to the child items.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Service

    ''' <summary>
    ''' List of Service Model Meter objects.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class ServiceModelMeterList
        Inherits CalvefenBusinessListBase(Of ServiceModelMeterList, ServiceModelMeter)

#Region " Begin Standard Code "

#Region " Shared Helper Methods "

        ''' <summary>
        ''' Return the root ServiceModel object.
        ''' </summary>
        Friend ReadOnly Property RootParent() As ServiceModel
            Get
                ' Returns Nothing when there is no parent or the parent is not a ServiceModel.
                Return TryCast(Me.Parent, ServiceModel)
            End Get
        End Property

#End Region

#Region " Overridden Core Methods "

        ''' <summary>
        ''' Runs for binding AddNew. It creates the meter through its factory and adds it, so the
        ''' new item is already a child of this list when returned.
        ''' </summary>
        Protected Overrides Function AddNewCore() As Object
            Dim obj As ServiceModelMeter = ServiceModelMeter.GetObject()
            Add(obj)
            Return obj
        End Function

#End Region

#Region " Authorization Rules "


#End Region

#Region " Factory Methods "


#End Region

#End Region

#Region " Constructor "

        ' prevents client code from creating a new instance - use factory methods instead.
        Private Sub New()
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Loads a list of table objects.
        ''' </summary>
        ''' <param name="ServiceModelId">Service Model Id</param>
        Friend Shared Function GetList(ByVal ServiceModelId As Integer) As ServiceModelMeterList
            ' An id below 1, such as 0 for an unsaved model, gives an empty new list without a
            ' database call. An id of 5 loads the rows whose ServiceModelId is 5.
            If ServiceModelId < 1 Then
                Return DataPortal.CreateChild(Of ServiceModelMeterList)()
            Else
                Return DataPortal.FetchChild(Of ServiceModelMeterList)(ServiceModelId)
            End If
        End Function

        Friend Shared Function NewList() As ServiceModelMeterList
            Return DataPortal.CreateChild(Of ServiceModelMeterList)()
        End Function


        Private Overloads Sub Child_Create()
            MyBase.Child_Create()
        End Sub

        ''' <summary>
        ''' Unlike the read-only lists, this editable list needs no IsReadOnly toggle before Add.
        ''' </summary>
        Private Sub Child_Fetch(ByVal ServiceModelId As Integer)

            Using mgr = ConnectionManager.GetCompanyManager( _
                    ConnectionManager.ConnectionType.Platform)
                Using cmd = mgr.Connection.CreateCommand

                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT * 
                              FROM {0} 
                              WHERE {1} = @Id", _
                                                    "[sv].[ServiceModelMeterExpanded]", _
                                                    "ServiceModelId")
                    cmd.Parameters.AddWithValue("@Id", ServiceModelId)

                    Using dr = New ExtendedSafeDataReader(cmd.ExecuteReader)
                        Do While dr.Read()
                            Me.Add(ServiceModelMeter.GetObject(dr))
                        Loop
                    End Using
                End Using
            End Using
        End Sub

        Protected Overrides Sub Child_Update(ParamArray parameters() As Object)
            ' parameters(0) must be a ServiceModel. Any other type raises InvalidCastException,
            ' and an empty array raises IndexOutOfRangeException.
            MyBase.Child_Update(DirectCast(parameters(0), ServiceModel).Id)
        End Sub

#End Region

    End Class

End Namespace
