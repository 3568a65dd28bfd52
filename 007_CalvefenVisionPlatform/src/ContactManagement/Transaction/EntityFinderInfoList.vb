' Loads a list of entity matches for a finder, filtered by object types, optional search text and
' an exclusion setting. GetList wraps its three arguments in a FilterCriteria and hands it to the
' CSLA data portal. The portal then calls DataPortal_Fetch, which runs the [crm].[getEntityFinder]
' stored procedure and turns each returned row into an EntityFinderInfo. NewList returns an empty
' list through the portal's create path instead.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions

Namespace ContactManagement.Transaction

    <Serializable>
    Public Class EntityFinderInfoList
        Inherits CalvefenBusinessListBase(Of EntityFinderInfoList, EntityFinderInfo)

#Region " Factory Methods "

        Private Sub New()
            ' As per CSLA documentation factory methods must be provided and the constructor must be private
            ' require the use of the factory methods.
        End Sub

        Friend Shared Function NewList() As EntityFinderInfoList
            Return DataPortal.Create(Of EntityFinderInfoList)()
        End Function

        ''' <summary>
        ''' The criteria object is the only way the filter values reach DataPortal_Fetch, so any new
        ''' filter must be added both here and to FilterCriteria.
        ''' </summary>
        Friend Shared Function GetList(ObjectType As String, SearchText As String, ExcludeObjects As Enumerations.ExcludeObjectsOther) As EntityFinderInfoList
            Return DataPortal.Fetch(Of EntityFinderInfoList)(New FilterCriteria(ObjectType, SearchText, ExcludeObjects))
        End Function

#End Region

#Region " Criteria Objects "

        ''' <summary>
        ''' Serializable so the criteria can travel with the data portal call; its values are set
        ''' once in the constructor and only read afterwards.
        ''' </summary>
        <Serializable()>
        Private Class FilterCriteria
            Inherits CriteriaBase

            Public ReadOnly Property ObjectTypes As String
            Public ReadOnly Property SearchCriteria As String
            Public ReadOnly Property ExcludeObjects As Enumerations.ExcludeObjectsOther

            Public Sub New(ObjectType As String, SearchText As String, OtherExclusion As Enumerations.ExcludeObjectsOther)
                Me._ObjectTypes = ObjectType
                Me._SearchCriteria = SearchText
                Me._ExcludeObjects = OtherExclusion
            End Sub

        End Class

#End Region

#Region " Data Access "

        Private Sub DataPortal_Fetch(criteria As FilterCriteria)

            ' List-changed notifications are off while rows are added, so bound consumers get no
            ' event per row; they are switched back on once the reader is exhausted.
            Me.RaiseListChangedEvents = False

            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[crm].[getEntityFinder]"
                    cmd.Parameters.AddTableParameter("@ObjectType", criteria.ObjectTypes)
                    ' Empty or whitespace-only search text sends no @SearchCriteria parameter at
                    ' all; otherwise user wildcards become SQL ones, so "smi*" is sent as "smi%".
                    If Not String.IsNullOrWhiteSpace(criteria.SearchCriteria) Then
                        cmd.Parameters.AddWithValue("@SearchCriteria", criteria.SearchCriteria.Replace("*", "%"))
                    End If
                    ' The exclusion setting is always sent, whatever its value.
                    cmd.Parameters.AddWithValue("@ExcludeObjects", criteria.ExcludeObjects)

                    Using sdr = New ExtendedSafeDataReader(cmd.ExecuteReader)
                        Do While sdr.Read()
                            Me.Add(EntityFinderInfo.GetObject(sdr))
                        Loop
                    End Using
                End Using
            End Using

            Me.RaiseListChangedEvents = True

        End Sub

#End Region


    End Class

End Namespace
