' Holds one read-only row of the breakpoint reference table: an assembly's file name and its raw
' bytes. A list fetch passes its open reader to GetObject, which runs Child_Fetch through the CSLA
' child data portal to copy the current row's columns into the private fields.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Admin.Breakpoints

    <Serializable()> _
    Public NotInheritable Class BreakpointReferenceInfo
        Inherits CalvefenReadOnlyBase(Of BreakpointReferenceInfo)

#Region " Declarations "

        Private _Id As Integer
        Private _AssemblyFileName As String
        Private _AssemblyInBytes As Byte()

#End Region

#Region " Properties "

        Public Overrides ReadOnly Property Id As Integer
            Get
                Return _Id
            End Get
        End Property

        Public ReadOnly Property AssemblyFileName As String
            Get
                Return _AssemblyFileName
            End Get
        End Property

        Public ReadOnly Property AssemblyInBytes As Byte()
            Get
                Return _AssemblyInBytes
            End Get
        End Property

        Public ReadOnly Property AssemblyName As String
            Get
                ' Derived from the file name: for example, Foo.dll gives Foo, and a Nothing file
                ' name gives Nothing.
                Return IO.Path.GetFileNameWithoutExtension(AssemblyFileName)
            End Get
        End Property

#End Region

#Region " Synchronised "

        Private Sub New()
            ' Prevent direct creation of objects
        End Sub

        Friend Shared Function GetObject(dr As ExtendedSafeDataReader) As BreakpointReferenceInfo
            Return DataPortal.FetchChild(Of BreakpointReferenceInfo)(New Object() {dr})
        End Function

        Private Sub Child_Fetch(edr As ExtendedSafeDataReader)

            With edr
                _Id = .GetInteger("BreakpointReferenceId")
                _AssemblyFileName = .GetString("AssemblyFileName")
                ' The Assembly column is cast directly to a byte array, so it must hold binary
                ' data; any other value type makes DirectCast throw.
                _AssemblyInBytes = DirectCast(.GetValue("Assembly"), Byte())
            End With

        End Sub


#End Region

    End Class

End Namespace
