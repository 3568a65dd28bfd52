' Holds one job stage as a read-only lookup item for IComboCheckedList. NewObject creates the
' active (None) placeholder with Id -1, which StageLookupInfoList puts first. GetObject passes a
' reader row through the data portal to Child_Fetch, which copies StageId, Code, Description and
' IsActive into private fields. Nothing changes those fields after creation, so each item stays as
' it was loaded.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Reporting.JobCosting

    <Serializable>
    Public NotInheritable Class StageLookupInfo
        Inherits CalvefenReadOnlyBase(Of StageLookupInfo)
        Implements IComboCheckedList

        Public Overrides ReadOnly Property Id As Integer Implements IComboCheckedList.Id
            Get
                Return _Id
            End Get
        End Property
        Private _Id As Integer

        Public ReadOnly Property Code As String Implements IComboCheckedList.Code
            Get
                Return _Code
            End Get
        End Property
        Private _Code As String

        Public ReadOnly Property Description As String Implements IComboCheckedList.Description
            Get
                Return _Description
            End Get
        End Property
        Private _Description As String

        Public ReadOnly Property Active As Boolean Implements IComboCheckedList.Active
            Get
                Return _Active
            End Get
        End Property
        Private _Active As Boolean

        Private Sub New()
            ' Require use of Factory methods
        End Sub

        ''' <summary>
        ''' Built directly, without the data portal or a reader row; Id -1 marks the placeholder
        ''' entry.
        ''' </summary>
        Friend Shared Function NewObject() As StageLookupInfo
            Return New StageLookupInfo() With {
                ._Id = -1,
                ._Code = "(None)",
                ._Description = "(None)",
                ._Active = True
            }
        End Function

        Friend Shared Function GetObject(dr As ExtendedSafeDataReader) As StageLookupInfo
            Return Csla.DataPortal.FetchChild(Of StageLookupInfo)(New Object() {dr})
        End Function

        ''' <summary>
        ''' Column names must match the SELECT in StageLookupInfoList, and the reader must already
        ''' be positioned on a row.
        ''' </summary>
        Private Sub Child_Fetch(edr As ExtendedSafeDataReader)
            With edr
                _Id = .GetInteger("StageId")
                _Code = .GetString("Code")
                _Description = .GetString("Description")
                _Active = .GetBoolean("IsActive")
            End With
        End Sub

    End Class

End Namespace
