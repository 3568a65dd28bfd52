' Loads a read-only list of saved transaction lines for one fixed asset between two dates. GetList
' wraps the dates and the asset id in a FixedAssetTransactionViewCriteria and passes it to the
' CSLA data portal, which calls DataPortal_Fetch. DataPortal_Fetch runs a stored procedure and
' turns each returned row into an item, typed by the row's TransactionType column. The list is
' unlocked for the load and locked again afterwards, so callers receive it read-only.
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core

Namespace FixedAssets.Enquiry

    <Serializable()>
    Public Class FixedAssetSavedTransactionLineInfoList
        Inherits CalvefenReadOnlyListBase(Of FixedAssetSavedTransactionLineInfoList, FixedAssetSavedTransactionLineInfo)

#Region " Constructors "

        Private Sub New()
            'no direct creation by client code
        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Friend, so only code in this assembly can request the list; with the constructor
        ''' private, this is the way to obtain one.
        ''' </summary>
        Friend Shared Function GetList(ByVal startDate As Date, ByVal endDate As Date, ByVal fixedAssetId As Integer) As FixedAssetSavedTransactionLineInfoList
            Dim criteria As New FixedAssetTransactionViewCriteria(startDate, endDate, fixedAssetId)
            Return DataPortal.Fetch(Of FixedAssetSavedTransactionLineInfoList)(criteria)
        End Function

#End Region

#Region " Data Access "

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As FixedAssetTransactionViewCriteria)
            ' Adding items needs the list writable, and turning change events off stops the bulk
            ' load from raising a notification per row; both settings are reversed once the reader
            ' is exhausted.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False
            Using cm As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = cm.Connection.CreateCommand()
                    With cmd
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "[fa].[getFixedAssetSavedTransactionLines]"
                        .Parameters.AddWithValue("@FixedAssetId", criteria.FixedAssetId)
                        .Parameters.AddWithValue("@StartDate", criteria.StartDate)
                        .Parameters.AddWithValue("@EndDate", criteria.EndDate)
                    End With
                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While dr.Read()
                            ' Each row becomes an item through the generic
                            ' FixedAssetTransactionLineInfo factory, given the reader positioned
                            ' on that row and the row's TransactionType column read as the
                            ' enumeration.
                            Me.Add(FixedAssetTransactionLineInfo(Of FixedAssetSavedTransactionLineInfo).GetObject(dr, _
                            dr.GetEnum(Of TransactionType)("TransactionType")))
                        End While
                    End Using
                End Using
            End Using
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

End Namespace
