Imports Calvefen.Vision.Platform.Core
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data

Namespace FixedAssets
''' <summary>
''' Every row of [fa].[DepreciationBook], as lookup entries.
''' </summary>
<Serializable()> _
Public NotInheritable Class DepreciationBookLookupInfoList
    Inherits CalvefenReadOnlyListBase(Of DepreciationBookLookupInfoList, DepreciationBookLookupInfo)

    Private Sub New()
        'Use factory methods and do not use direct creation
    End Sub

    Private Overloads Sub DataPortal_Fetch()
        Me.IsReadOnly = False
        Me.RaiseListChangedEvents = False
        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = ctx.Connection.CreateCommand
                cmd.CommandType = CommandType.Text
                cmd.CommandText = "SELECT * FROM [fa].[DepreciationBook]"
                Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                    Do While dr.Read
                        Me.Add(DepreciationBookLookupInfo.GetObject(dr))
                    Loop
                End Using
            End Using
        End Using
        Me.IsReadOnly = True
        Me.RaiseListChangedEvents = True
    End Sub

End Class
End Namespace
