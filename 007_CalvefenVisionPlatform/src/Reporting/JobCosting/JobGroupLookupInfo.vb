' Holds one job group as a read-only lookup item for IComboCheckedList. The owning list passes
' each reader row to GetObject, and the data portal then calls Child_Fetch. Child_Fetch puts the
' JobGroupId, Code, Description and IsActive columns into private fields, which the interface
' properties return unchanged. GetObject is the only factory, so every instance comes from a
' database row.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Reporting.JobCosting

    <Serializable>
    Public NotInheritable Class JobGroupLookupInfo
        Inherits CalvefenReadOnlyBase(Of JobGroupLookupInfo)
        Implements IComboCheckedList

        Public Overrides ReadOnly Property Id As Integer Implements IComboCheckedList.Id
            Get
                Return _Id
            End Get
        End Property
        Private _Id As Integer

        Public ReadOnly Property Description As String Implements IComboCheckedList.Description
            Get
                Return _description
            End Get
        End Property
        Private _description As String

        Public ReadOnly Property Code As String Implements IComboCheckedList.Code
            Get
                Return _code
            End Get
        End Property
        Private _code As String

        Public ReadOnly Property Active As Boolean Implements IComboCheckedList.Active
            Get
                Return _active
            End Get
        End Property
        Private _active As Boolean

        Private Sub New()
            ' Require use of Factory methods
        End Sub

        ''' <summary>
        ''' Declared Friend, so only code in this assembly, such as the list's fetch loop, can
        ''' create items.
        ''' </summary>
        Friend Shared Function GetObject(dr As ExtendedSafeDataReader) As JobGroupLookupInfo
            Return Csla.DataPortal.FetchChild(Of JobGroupLookupInfo)(dr)
        End Function

        ''' <summary>
        ''' Runs on the reader's current row; the column names must match those selected by
        ''' JobGroupLookupInfoList.
        ''' </summary>
        Private Sub Child_Fetch(edr As ExtendedSafeDataReader)
            With edr
                _Id = .GetInteger("JobGroupId")
                _code = .GetString("Code")
                _description = .GetString("Description")
                _active = .GetBoolean("IsActive")
            End With
        End Sub

    End Class

End Namespace
