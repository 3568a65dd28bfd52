' Represents one cost centre as a read-only lookup item for IComboCheckedList. NewObject builds
' the placeholder entry with Id -1 and the text (None), marked active, which the list puts first.
' GetObject wraps a reader row and lets the data portal call Child_Fetch, which copies
' CostCentreId, Code, Description and IsActive into private fields. The fields are set only at
' creation, so each instance stays unchanged afterwards.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Reporting.JobCosting

    <Serializable>
    Public NotInheritable Class CostCentreLookupInfo
        Inherits CalvefenReadOnlyBase(Of CostCentreLookupInfo)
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

        Public ReadOnly Property Active As Boolean Implements IComboCheckedList.Active
            Get
                Return _isActive
            End Get
        End Property
        Private _isActive As Boolean

        Private Sub New()
            ' Require use of Factory methods
        End Sub

        ''' <summary>
        ''' Built directly, without the data portal or a reader row. Id -1 marks it as the
        ''' no-selection choice.
        ''' </summary>
        Friend Shared Function NewObject() As CostCentreLookupInfo
            Return New CostCentreLookupInfo() With {
                ._Id = -1,
                ._code = "(None)",
                ._description = "(None)",
                ._isActive = True
            }
        End Function

        Friend Shared Function GetObject(dr As ExtendedSafeDataReader) As CostCentreLookupInfo
            Return Csla.DataPortal.FetchChild(Of CostCentreLookupInfo)(New Object() {dr})
        End Function

        ''' <summary>
        ''' Each column read here must appear in the SELECT of CostCentreLookupInfoList, and the
        ''' reader must already sit on a row.
        ''' </summary>
        Private Sub Child_Fetch(edr As ExtendedSafeDataReader)
            With edr
                _Id = .GetInteger("CostCentreId")
                _code = .GetString("Code")
                _description = .GetString("Description")
                _isActive = .GetBoolean("IsActive")
            End With
        End Sub

    End Class

End Namespace
