' Holds a CSLA child list of solution references, which is filled row by row from a data reader or
' extended through AddNew.
Namespace Admin.Breakpoints
<Serializable()>
Public Class BreakpointSolutionReferenceList
    Inherits Core.CalvefenBusinessListBase(Of BreakpointSolutionReferenceList, BreakpointSolutionReference)

    Public Function AddNew(FullFileName As String) As BreakpointSolutionReference

        Dim obj As BreakpointSolutionReference =
            BreakpointSolutionReference.NewObject(FullFileName)
        MyBase.Add(obj)

        Return obj

    End Function

    Public Function GetAssemblyNames() As IEnumerable(Of System.Reflection.AssemblyName)

        ' Removes duplicate assemblies by full name, keeping the first reference in list order.
        Return Me.Select(Function(obj) obj.GetAssemblyName()).GroupBy(Function(n) n.FullName).Select(Function(g) g.First())

    End Function

#Region " Data Access "

    Private Sub New()

        ' Use factory methods And do Not use direct creation.

    End Sub

    Friend Shared Function GetList(edr As Core.Data.ExtendedSafeDataReader) As BreakpointSolutionReferenceList
        ' CSLA's FetchChild creates the list and calls Child_Fetch with the reader, since the
        ' constructor is private.
        Return Csla.DataPortal.FetchChild(Of BreakpointSolutionReferenceList)(edr)
    End Function

    Private Overloads Sub Child_Fetch(edr As Core.Data.ExtendedSafeDataReader)

        ' Reads until the reader is exhausted, adding one reference per row.
        While edr.Read()
            MyBase.Add(BreakpointSolutionReference.GetObject(edr))
        End While

    End Sub

#End Region


End Class
End Namespace
