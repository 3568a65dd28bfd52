Imports Csla

Namespace FixedAssets
    ''' <summary>
    ''' Read-only lines of one depreciation method, in period order.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class DepreciationMethodLineDetailInfoList
        Inherits Core.CalvefenReadOnlyListBase(Of DepreciationMethodLineDetailInfoList, DepreciationMethodLineDetailInfo)

#Region " Factory Methods "

        Public Sub New()
        End Sub

        ''' <summary>
        ''' A method with no lines yields an empty list.
        ''' </summary>
        Friend Shared Function GetList(ByVal DepreciationMethodId As Integer) As DepreciationMethodLineDetailInfoList
            ' FetchChild runs Child_Fetch with this id, and that fetch opens its own connection
            ' instead of using one from the caller.
            Return DataPortal.FetchChild(Of DepreciationMethodLineDetailInfoList)(DepreciationMethodId)
        End Function

#End Region

#Region " Data Access "

        Private Sub Child_Fetch(ByVal DepreciationMethodId As Integer)
            ' The list is unlocked so that Add may be called while it fills, and it is locked
            ' again once the reader is exhausted.
            IsReadOnly = False
            ' Change notifications stay off while rows are added, so listeners are not told about
            ' each row as it arrives.
            RaiseListChangedEvents = False

            Using ctx = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    With cmd
                        .CommandType = CommandType.Text
                        ' Ordered by PeriodNumber ascending, so list position follows the stored
                        ' period numbers.
                        .CommandText = String.Format("SELECT * 
                             FROM {0} 
                             WHERE {1} = @Id
                             ORDER BY {2} ASC", "[fa].[DepreciationMethodLine]",
                                                "DepreciationMethodId",
                                                "PeriodNumber")

                        ' Only the method id comes from outside, and it goes in as a parameter,
                        ' while the table and column names are fixed literals.
                        .Parameters.AddWithValue("@Id", DepreciationMethodId)

                        Using dr = New Core.Data.ExtendedSafeDataReader(.ExecuteReader)
                            Do While dr.Read
                                ' Each loop pass reads one row and hands the reader on to
                                ' GetObject, which loads that current row as one line.
                                Add(DepreciationMethodLineDetailInfo.GetObject(dr))
                            Loop
                        End Using
                    End With
                End Using
            End Using

            IsReadOnly = True
            ' Events come back on only after IsReadOnly is set, so the finished list is locked
            ' before any listener is told of changes.
            RaiseListChangedEvents = True
        End Sub

#End Region

    End Class


End Namespace
