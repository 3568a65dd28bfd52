Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace FixedAssets.Enquiry

    ''' <summary>
    ''' Business object representing a <see cref="DepreciationRunLineInfo">DepreciationRunLineInfo</see>
    ''' items.
    ''' </summary>
    <Serializable()>
    Public Class DepreciationRunLineInfoList
        Inherits CalvefenReadOnlyListBase(Of DepreciationRunLineInfoList, DepreciationRunLineInfo)

#Region " Constructors "

        Private Sub New()

        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Factory method. Creates a new read-only list containing depreciation run line item information
        ''' for the specified fixed asset and time period.
        ''' </summary>
        Friend Shared Function GetList(fixedAssetId As Integer, startDate As Date, endDate As Date) As DepreciationRunLineInfoList
            ' The criteria constructor takes the dates first and the asset id last, which is a
            ' different order from this method's parameters.
            Return Csla.DataPortal.Fetch(Of DepreciationRunLineInfoList)(New FixedAssetTransactionViewCriteria(startDate, endDate, fixedAssetId))
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Loads the details of a depreciation run for a given fixed asset
        ''' and within the specified time period.
        ''' </summary>
        Private Sub DataPortal_Fetch(criteria As FixedAssetTransactionViewCriteria)

            ' The list is kept read-only for callers, so it has to be unlocked before rows can be
            ' added here.
            IsReadOnly = False
            RaiseListChangedEvents = False

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[fa].[getDepreciationRunHistoryLines]"
                    cmd.Parameters.AddWithValue("@FixedAssetId", criteria.FixedAssetId)
                    cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)

                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)

                        ' Rows are added in the order the stored procedure returns them. The list
                        ' does no sorting of its own.
                        While edr.Read
                            Me.Add(DepreciationRunLineInfo.GetObject(edr))
                        End While

                    End Using

                End Using

            End Using

            ' Lock the list again so callers cannot change its contents.
            IsReadOnly = True
            RaiseListChangedEvents = True

        End Sub

#End Region

    End Class

End Namespace
