Imports System.Runtime.CompilerServices
Imports System.Reflection
Imports Calvefen.Vision.Platform.Reporting

Namespace Extensions
    Public Module DataSetExtensions

        ''' <summary>
        '''   Assessment whether the dataset contains at least one table that is not company details
        '''   containing data. 
        ''' </summary>
        <Extension()>
        Public Function ReportDataExists(Value As DataSet) As Boolean

            ' A Nothing dataset gives False rather than throwing.
            If Value IsNot Nothing Then

                ' One non-empty table is enough. A table named Company, in any letter case, is
                ' skipped, so a dataset with only company details counts as having no data.
                For Each dt As DataTable In Value.Tables

                    ' We don't include the Company Details as part of data verification

                    If Not dt.TableName.Equals("Company", StringComparison.InvariantCultureIgnoreCase) _
                        AndAlso dt.Rows.Count > 0 Then

                        Return True

                    End If

                Next

            End If

            Return False

        End Function


    End Module

End Namespace
