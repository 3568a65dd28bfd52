' Reflection and string helpers. One lists a type's report-parameter properties in display order.
' Three join strings with a delimiter, optionally replacing the last delimiter with a conjunction.
' One lists the types of an assembly that load without error.
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports Calvefen.Vision.Platform.Reporting

Namespace Extensions
    Public Module ExpressionExtensions

        <Extension()>
        Public Function GetPropertiesInReportAttributeOrder(source As System.Type) As List(Of PropertyInfo)

            ' GetProperties with no arguments returns only public properties.
            Dim properties As PropertyInfo() = source.UnderlyingSystemType.GetProperties()

            ' Keeps properties carrying ReportParameterAttribute, including inherited ones. They
            ' are sorted by ParameterControlCategory and then by Order, both taken from the first
            ' matching attribute.
            Return (From p As PropertyInfo In properties
                        Where p.GetCustomAttributes(GetType(ReportParameterAttribute), True).Count > 0
                        Order By DirectCast(p.GetCustomAttributes(GetType(ReportParameterAttribute), True).First(),
                                            ReportParameterAttribute).ParameterControlCategory,
                                 DirectCast(p.GetCustomAttributes(GetType(ReportParameterAttribute), True).First(),
                                            ReportParameterAttribute).Order).ToList()

        End Function

        <Extension()>
        Public Function ToDelimeterSeparatedString(source As List(Of String), delimeter As String) As String

            ' RemoveAll changes the list that was passed in, so the caller's list loses its null
            ' and empty entries. Whitespace-only strings are kept.
            source.RemoveAll(Function(s) String.IsNullOrEmpty(s))
            Return String.Join(delimeter, source.ToArray())

        End Function

        <Extension()>
        Public Function ToDelimeterSeparatedString(source As IEnumerable(Of String), delimeter As String) As String

            ' ToList builds a new list, so the caller's sequence is not changed by the removal
            ' above.
            Return ToDelimeterSeparatedString(source.ToList(), delimeter)

        End Function

        <Extension()>
        Public Function ToDelimeterSeparatedString(source As List(Of String), delimeter As String, coordinatingConjunction As String) As String

            ' For {"a","b","c"} with ", " and "and", the join gives "a, b, c". The last ", " at
            ' index 4 is removed and " and " is inserted there, giving "a, b and c". A single item
            ' has no delimiter and is returned unchanged.
            Dim result As String = ToDelimeterSeparatedString(source, delimeter)

            ' No conjunction or not enough elements, we return the original value

            If result.LastIndexOf(delimeter) < 0 OrElse String.IsNullOrEmpty(coordinatingConjunction.Trim()) Then

                Return result

            End If

            ' Removes the last delimeter Then put the coordinating conjunction In its place

            Return result.Remove(result.LastIndexOf(delimeter), delimeter.Length) _
                         .Insert(result.LastIndexOf(delimeter), $" {coordinatingConjunction.Trim()} ")

        End Function

        <Extension()>
        Public Function GetValidTypes(assemblyInfo As [Assembly]) As System.Collections.Generic.IEnumerable(Of Type)

            Try

                ' When some types cannot load, ReflectionTypeLoadException.Types holds the loaded
                ' ones and Nothing for each failure, so the failures are filtered out below.
                Return assemblyInfo.GetTypes()

            Catch ex As ReflectionTypeLoadException

                Return ex.Types.Where(Function(t) t IsNot Nothing)

            End Try

        End Function

    End Module

End Namespace
