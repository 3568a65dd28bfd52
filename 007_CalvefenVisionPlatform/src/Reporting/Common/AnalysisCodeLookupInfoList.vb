' Loads analysis codes from [cm].[AnalysisCode] into a read-only list for lookup controls,
' starting with the (None) placeholder from AnalysisCodeLookupInfo.NewObject. GetFilteredList
' wraps the active-type text in a SingleCriteria. The CSLA data portal routes that criteria to the
' matching DataPortal_Fetch overload, which keeps only rows whose named flag column equals 1. Each
' fetch overload opens the list for writing, appends the placeholder and then one item per reader
' row, and finally restores the read-only state and change notifications.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Reporting.Common
    ''' <summary>
    ''' Read Only list of Analysis Codes
    ''' </summary>
    <Serializable()>
    Public Class AnalysisCodeLookupInfoList
        Inherits CalvefenReadOnlyListBase(Of AnalysisCodeLookupInfoList, AnalysisCodeLookupInfo)

#Region " Business Methods "

#End Region

#Region " Factory Methods "

        Private Sub New()
            ' prevent direct creation
        End Sub

        ''' <summary>
        ''' activeType is used as the name of the flag column to filter on, for example
        ''' CustomersActive, SuppliersActive or AccountsActive from the selected columns.
        ''' </summary>
        Public Shared Function GetFilteredList(activeType As String) As AnalysisCodeLookupInfoList

            Return DataPortal.Fetch(Of AnalysisCodeLookupInfoList)(New SingleCriteria(Of AnalysisCodeLookupInfoList, String)(activeType))

        End Function

        ''' <summary>
        ''' Does the same load as the criteria overload but without a WHERE clause, so every row of
        ''' the table follows the placeholder.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch()

            ' CSLA read-only lists reject Add while IsReadOnly is True. ListChanged events are
            ' switched off so the load does not raise a notification for each added item.
            IsReadOnly = False
            RaiseListChangedEvents = False

            ' Added before the query runs, so the placeholder sits at index 0 even when the table
            ' returns no rows.
            Me.Add(AnalysisCodeLookupInfo.NewObject)

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT {0}, {1}, {2}, {3}, {4}, {5} FROM {6}", _
                                                     "AnalysisCodeId", _
                                                     "Code", _
                                                     "Description", _
                                                     "CustomersActive", _
                                                     "SuppliersActive", _
                                                     "AccountsActive", _
                                                     "[cm].[AnalysisCode]")

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)

                        While dr.Read

                            Me.Add(AnalysisCodeLookupInfo.GetObject(dr))

                        End While

                    End Using

                End Using
            End Using

            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub
        Private Overloads Sub DataPortal_Fetch(criteria As SingleCriteria(Of AnalysisCodeLookupInfoList, String))

            IsReadOnly = False
            RaiseListChangedEvents = False

            Me.Add(AnalysisCodeLookupInfo.NewObject)

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    ' The criteria text becomes a bracket-quoted identifier with each ] doubled.
                    ' For example, CustomersActive yields WHERE [CustomersActive]  = 1, and a]b
                    ' yields [a]]b]. A Nothing value is replaced by String.Empty so that Replace
                    ' is not called on Nothing.
                    cmd.CommandText = String.Format("SELECT {0}, {1}, {2}, {3}, {4}, {5} FROM {6} WHERE {7}  = 1", _
                                                     "AnalysisCodeId", _
                                                     "Code", _
                                                     "Description", _
                                                     "CustomersActive", _
                                                     "SuppliersActive", _
                                                     "AccountsActive", _
                                                     "[cm].[AnalysisCode]", _
                                                     "[" & If(criteria.Value, String.Empty).Replace("]", "]]") & "]")

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)

                        While dr.Read

                            Me.Add(AnalysisCodeLookupInfo.GetObject(dr))

                        End While

                    End Using

                End Using
            End Using

            ' Switched back only after every row is added, so callers receive a finished list that
            ' is read-only and raises change events again.
            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub


#End Region

    End Class

End Namespace
