' Holds the insurance children of one fixed asset. GetList starts an empty list for an asset id
' below 1; otherwise it selects every FixedAssetInsurance row whose FixedAssetId matches. On save
' the list receives the FixedAsset as its first update parameter and forwards that asset's Id, so
' each child writes itself against it.
Imports Calvefen.Vision.Platform.Core
Imports Csla


Namespace FixedAssets

  <Serializable()> _
Public NotInheritable Class FixedAssetInsuranceList
    Inherits CalvefenBusinessListBase(Of FixedAssetInsuranceList, FixedAssetInsurance)

#Region " Business Methods "
#Region " Properties "

    ''' <summary>
    ''' Returns Nothing when the list has no parent or the parent is not a FixedAsset.
    ''' </summary>
    Friend ReadOnly Property RootParent() As FixedAsset
        Get
            Return TryCast(Parent, FixedAsset)
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Creates the child through the data portal so it gets its initial id, then adds it here so
    ''' UniqueInsurance can see its siblings.
    ''' </summary>
    Protected Overrides Function AddNewCore() As Object
        Dim sc As FixedAssetInsurance = FixedAssetInsurance.GetObject
        Me.Add(sc)
        Return sc
    End Function


    Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As FixedAssetInsurance)
        MyBase.InsertItem(index, item)
    End Sub


#End Region

#Region " Factory Methods "

    Private Sub New()

    End Sub

    Friend Shared Function GetList(ByVal ParentId As Integer) As FixedAssetInsuranceList
        Dim retList As FixedAssetInsuranceList

        ' Ids of 0 or less mean the asset has no stored rows yet, so no query is run.
        If (ParentId < 1) Then
            retList = DataPortal.CreateChild(Of FixedAssetInsuranceList)()
        Else
            retList = DataPortal.FetchChild(Of FixedAssetInsuranceList)(ParentId)
        End If

        Return retList

    End Function

    Private Sub Child_Create()
        MyBase.Child_Create()
    End Sub


    Private Sub Child_Fetch(ByVal ParentId As Integer)

        Using ctx = Data.ConnectionManager.GetCompanyManager(Data.ConnectionManager.ConnectionType.Platform)

            Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand

                cmd.CommandType = CommandType.Text
                ' The table and column names are fixed literals; only the asset id is passed as a
                ' parameter.
                cmd.CommandText = String.Format("SELECT * 
                              FROM {0} 
                              WHERE {1} = @Id", "[fa].[FixedAssetInsurance]", "FixedAssetId")
                cmd.Parameters.AddWithValue("@Id", ParentId)


                Using edr As New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                    While edr.Read
                        Me.Add(FixedAssetInsurance.GetObject(edr))
                    End While
                End Using
            End Using
        End Using

    End Sub

#End Region
    ''' <summary>
    ''' Expects parameters(0) to be the owning FixedAsset. Passing its Id on means each child's
    ''' Child_Insert, Child_Update or Child_DeleteSelf receives the asset id.
    ''' </summary>
    Protected Overrides Sub Child_Update(ParamArray parameters() As Object)

        MyBase.Child_Update(DirectCast(parameters(0), FixedAsset).Id)

    End Sub

End Class

End Namespace
