' Fetches trading terms filtered on a boolean column named by the caller and exposes them as a
' read-only list. GetFilteredList sends the column name as criteria through the data portal to
' DataPortal_Fetch. DataPortal_Fetch checks the name, formats it into a SELECT against
' [cm].[TradingTerm] and compares that column with a True parameter.
' TradingTermLookupInfo.GetObject turns each row into an item.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions

Namespace Core

    <System.Serializable> _
    Public Class TradingTermLookupInfoList
        Inherits CalvefenReadOnlyListBase(Of TradingTermLookupInfoList, TradingTermLookupInfo)


        Private Sub New()
        End Sub

        Public Shared Function GetFilteredList(ByVal activeType As String) As TradingTermLookupInfoList
            Return DataPortal.Fetch(Of TradingTermLookupInfoList)(New SingleCriteria(Of TradingTermLookupInfoList, String)(activeType))
        End Function

        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of TradingTermLookupInfoList, String))

            ' The list is unlocked for filling here and locked again once all rows are added.
            Me.IsReadOnly = False

            ' A column name cannot be sent as a SQL parameter, so it is formatted into the text.
            ' The pattern allows only one run of word characters with optional brackets: "Sales"
            ' or "[Sales]" pass, while "a b" or "x;y" throw before any connection is opened.
            If criteria.Value IsNot Nothing AndAlso Not Regex.IsMatch(criteria.Value, "^\[?\w+\]?$") Then
                Throw New ArgumentException("Invalid filter column.", "criteria")
            End If

            Using imanager As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using command As SqlClient.SqlCommand = imanager.Connection.CreateCommand()
                    command.CommandType = CommandType.Text

                    command.CommandText = String.Format("SELECT {0},
                                     {1},
                                     {2}
                                FROM {3}
                               WHERE {4} = @TrueValue", "TradingTermId",
                                                 "Description",
                                                 "TradingTermTypeId",
                                                 "[cm].[TradingTerm]",
                                                 criteria.Value)


                    ' Only the compared value is parameterised; True is sent as a boolean value.
                    command.Parameters.AddWithValue("@TrueValue", True)

                    Using dr As New ExtendedSafeDataReader(command.ExecuteReader())
                        While dr.Read()
                            Me.Add(TradingTermLookupInfo.GetObject(dr))
                        End While
                    End Using
                End Using
            End Using

            Me.IsReadOnly = True

        End Sub


    End Class

End Namespace
