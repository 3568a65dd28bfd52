' Represents one sort code as a lookup item for IComboCheckedList. GetObject hands a reader row to
' the data portal, which calls Child_Fetch to copy SortCodeId, Code and Description. NewObject
' builds the (None) placeholder with Id -1, which the list adds first. No active flag is stored,
' because every instance reports itself as active.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Reporting.JobCosting

    <Serializable>
    Public NotInheritable Class SortCodeLookupInfo
        Inherits CalvefenReadOnlyBase(Of SortCodeLookupInfo)
        Implements IComboCheckedList

        Public Overrides ReadOnly Property Id As Integer Implements IComboCheckedList.Id
            Get
                Return _Id
            End Get
        End Property
        Private _Id As Integer

        Public ReadOnly Property Code As String Implements IComboCheckedList.Code
            Get
                Return _code
            End Get
        End Property
        Private _code As String

        Public ReadOnly Property Description As String Implements IComboCheckedList.Description
            Get
                Return _description
            End Get
        End Property
        Private _description As String

        ''' <summary>
        ''' Always True, with no field behind it; the list query already limits rows to JobActive =
        ''' 1.
        ''' </summary>
        Public ReadOnly Property Active As Boolean Implements IComboCheckedList.Active
            Get
                Return True
            End Get
        End Property

        Private Sub New()
            ' Require use of Factory methods
        End Sub

        Friend Shared Function NewObject() As SortCodeLookupInfo
            Return New SortCodeLookupInfo() With {
                ._Id = -1,
                ._code = "(None)",
                ._description = "(None)"
            }
        End Function

        Friend Shared Function GetObject(edr As ExtendedSafeDataReader) As SortCodeLookupInfo
            Return DataPortal.FetchChild(Of SortCodeLookupInfo)(edr)
        End Function

        ''' <summary>
        ''' Reads no IsActive column, which matches the three columns the list selects.
        ''' </summary>
        Private Sub Child_Fetch(edr As ExtendedSafeDataReader)
            With edr
                _Id = .GetInteger("SortCodeId")
                _code = .GetString("Code")
                _description = .GetString("Description")
            End With
        End Sub

    End Class

End Namespace
