Imports System.Data.SqlClient
Imports System.Runtime.CompilerServices
Namespace Extensions
''' <summary>
''' Extension methods for ADO.NET
''' </summary>
<HideModuleName()>
Public Module SqlParameterExtensions

    ''' <summary>
    ''' For splitting delimited strings, for passing into SQL Procs .. string must be CSV
    ''' </summary>
    ''' <param name="paramaterName">parameter name</param>
    ''' <returns>SQLParameter</returns>
    <Extension()> _
    Public Function AddTableParameter(source As SqlParameterCollection, ByVal paramaterName As String, ByVal value As String) As SqlParameter
        Dim list As New List(Of Integer)
        ' Nothing, an empty string and "-2" all give an empty table parameter rather than an
        ' error.
        If Not String.IsNullOrEmpty(value) AndAlso Not value.Equals("-2") Then
            Dim array As String() = (value.ToString().Split(","c))
            For Each id As String In array
                ' Throws when an item is not a whole number, including the empty item in "1,,2".
                list.Add(Convert.ToInt32(id))
            Next
        End If

        Return AddTableParameter(source, paramaterName, list)
    End Function

    ''' <summary>
    '''  For passing lists of integers into SQL Procs
    ''' </summary>
    ''' <param name="paramaterName">parameter name</param>
    ''' <returns>SQLParameter</returns>
    <Extension()> _
    Public Function AddTableParameter(source As SqlParameterCollection, ByVal paramaterName As String, ByVal value As List(Of Integer)) As SqlParameter

        Dim tableParam As DataTable = New DataTable()
        ' A single integer column. Structured parameter rows map to the SQL table type by
        ' position.
        tableParam.Columns.Add("ParamValue", GetType(Integer))

        ' An empty list sends an empty table.
        For Each id As Integer In value
            tableParam.Rows.Add(id)

        Next

        Dim param As SqlParameter = New SqlParameter(paramaterName, SqlDbType.Structured) With {.Value = tableParam}
        source.Add(param)
        Return param

    End Function

    ''' <summary>
    ''' For passing lists of strings into SQL Procs
    ''' </summary>
    ''' <param name="paramaterName">parameter name</param>
    ''' <returns>SQLParameter</returns>
    <Extension()> _
    Public Function AddTableParameter(source As SqlParameterCollection, ByVal paramaterName As String, ByVal value As List(Of String)) As SqlParameter

        Dim tableParam As DataTable = New DataTable()
        tableParam.Columns.Add("ParamValue", GetType(String))

        For Each id As String In value
            ' Values longer than 255 characters are cut to the first 255, and trailing spaces are
            ' removed. A Nothing item throws.
            tableParam.Rows.Add(id.PadRight(255).Substring(0, 255).TrimEnd)

        Next

        Dim param As SqlParameter = New SqlParameter(paramaterName, SqlDbType.Structured) With {.Value = tableParam}
        source.Add(param)
        Return param

    End Function
End Module
End Namespace
