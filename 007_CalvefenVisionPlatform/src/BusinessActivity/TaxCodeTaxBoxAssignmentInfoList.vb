' Loads every tax box assignment that has a tax code into a read-only list of
' TaxCodeTaxBoxAssignmentInfo items. DataPortal_Fetch unlocks the list, runs one query joining
' assignments to tax codes and tax boxes, adds one item per row and relocks the list.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace BusinessActivity
    <Serializable()>
    Public Class TaxCodeTaxBoxAssignmentInfoList
        Inherits CalvefenReadOnlyListBase(Of TaxCodeTaxBoxAssignmentInfoList, TaxCodeTaxBoxAssignmentInfo)

#Region "Factory Methods"

        Public Sub New()
            'not intended to be called
        End Sub

        ''' <summary>
        ''' Retrieves all TaxCode TaxBoxAssignments
        ''' </summary>
        ''' <remarks></remarks>
        Private Shadows Sub DataPortal_Fetch()
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand()

                    cmd.CommandType = CommandType.Text
                    ' Left outer joins keep assignments whose tax code or tax box row is absent,
                    ' leaving those joined columns null. The WHERE clause drops assignments with
                    ' no TaxCodeId. Placeholder {1} serves both the select list and the filter,
                    ' and the aliases must match the column names Child_Fetch reads.
                    cmd.CommandText =
                        String.Format("SELECT T.{0}, T.{1}, TC.{2} AS TaxCode, TC.{3} AS TaxDescription, T.{4}, TB.{5} AS TaxBoxCode, TB.{6} AS TaxBoxDescription, T.{7} FROM {8} T " &
                                      "LEFT OUTER JOIN {9} TC ON TC.{10} = T.{1} " &
                                      "LEFT OUTER JOIN {11} TB ON TB.{12} = T.{4} WHERE T.{1} IS NOT NULL",
                                      "TaxBoxAssignmentId", "TaxCodeId", "Code", "Description",
                                      "TaxBoxId", "Code", "Description", "TaxBoxAssignmentTypeId",
                                      "[ba].[TaxBoxAssignment]", "[cm].[TaxCode]", "TaxCodeId", "[ba].[TaxBox]", "TaxBoxId")

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)

                        Do While dr.Read

                            Me.Add(TaxCodeTaxBoxAssignmentInfo.GetObject(dr))

                        Loop

                    End Using

                End Using

            End Using

            ' Relocked so the list handed back rejects further adds; if the query throws, these
            ' lines never run.
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True

        End Sub

#End Region

    End Class
End Namespace
