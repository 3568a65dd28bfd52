' Holds the fixed-asset rows attached to one Insurance as a CSLA child collection. GetList either
' creates an empty list or fetches every [fa].[FixedAssetInsurance] row for the given InsuranceId,
' turning each reader row into an InsuranceFixedAsset. Items added through the binding path come
' from the parameterless InsuranceFixedAsset.GetObject. On save, Child_Update expects the owning
' Insurance as its first parameter and hands only its Id to the base update.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace FixedAssets
''' -----------------------------------------------------------------------------
''' Project	 : Platform
''' Class	 : InsuranceFixedAssetList
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' Child table of <see cref="Insurance" />
''' </summary>
''' <remarks>
''' </remarks>
''' -----------------------------------------------------------------------------
<Serializable()> _
Public NotInheritable Class InsuranceFixedAssetList
    Inherits CalvefenBusinessListBase(Of InsuranceFixedAssetList, InsuranceFixedAsset)

#Region " Business Methods "

    ''' <summary>
    ''' Returns Nothing when the list has no parent or its parent is not an Insurance, because
    ''' TryCast does not throw.
    ''' </summary>
    Friend ReadOnly Property RootParent() As Insurance
        Get
            Return TryCast(Me.Parent, Insurance)
        End Get
    End Property

    ''' <summary>
    ''' Called by the binding infrastructure for a new row. The fresh InsuranceFixedAsset is added
    ''' to this list before it is returned, so the caller receives an item that is already in the
    ''' collection.
    ''' </summary>
    Protected Overrides Function AddNewCore() As Object

        Dim InsuranceFixedAsset As InsuranceFixedAsset = InsuranceFixedAsset.GetObject
        Me.Add(InsuranceFixedAsset)
        Return InsuranceFixedAsset

    End Function

#End Region

#Region " Factory Methods "

    Private Sub New()
        ' use factory methods instead
    End Sub

    Friend Shared Function GetList(ByVal ParentId As Integer) As InsuranceFixedAssetList

        ' Ids below 1 are not looked up. A ParentId of 0 yields an empty child list with no
        ' database call, while 42 runs Child_Fetch with 42.
        If ParentId < 1 Then
            Return DataPortal.CreateChild(Of InsuranceFixedAssetList)()
        Else
            Return DataPortal.FetchChild(Of InsuranceFixedAssetList)(ParentId)
        End If

    End Function

#End Region

#Region " Data Access "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Loads a default instance of <see cref="InsuranceFixedAssetList" />.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Private Sub Child_Create()

        MyBase.Child_Create()

    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Loads a <see cref="InsuranceFixedAssetList" /> collection.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Private Sub Child_Fetch(ByVal ParentId As Integer)

        Using CompanyManager = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using Cmd As SqlClient.SqlCommand = CompanyManager.Connection.CreateCommand
                Cmd.CommandType = CommandType.Text
                ' Only the InsuranceId value travels as the @Id parameter. The table and column
                ' names are fixed text formatted into the statement.
                Cmd.CommandText = String.Format("SELECT * " & vbCrLf & _
                                                "                              FROM {0} " & vbCrLf & _
                                                "                              WHERE {1} = @Id", _
                                                "[fa].[FixedAssetInsurance]", _
                                                "InsuranceId")

                Cmd.Parameters.AddWithValue("@Id", ParentId)

                Using Dr As New Data.ExtendedSafeDataReader(Cmd.ExecuteReader())
                    While Dr.Read()
                        ' Each reader row becomes one child through InsuranceFixedAsset.GetObject,
                        ' in the order the query returns them.
                        Me.Add(InsuranceFixedAsset.GetObject(Dr))
                    End While
                End Using
            End Using
        End Using

    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Update the child collection.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Protected Overrides Sub Child_Update(ByVal ParamArray parameters() As Object)

        ' parameters(0) must be the owning Insurance. The DirectCast throws if it is another type,
        ' and an empty array fails on the index.
        MyBase.Child_Update(DirectCast(parameters(0), Insurance).Id)

    End Sub

#End Region

End Class
End Namespace
