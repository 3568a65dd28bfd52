' Holds one user row as a read-only lookup item behind IComboCheckedList. The owning list hands
' each reader row to GetObject, and the data portal then calls Child_Fetch, which copies UserId,
' UserName and IsActive into private fields. The user name serves as both the interface's Code and
' its Description, so a combo shows the same text in either column.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Reporting.Admin

    <Serializable>
    Public NotInheritable Class UserLookupInfo
        Inherits CalvefenReadOnlyBase(Of UserLookupInfo)
        Implements IComboCheckedList

        Public Overrides ReadOnly Property Id As Integer Implements IComboCheckedList.Id
            Get
                Return _Id
            End Get
        End Property
        Private _Id As Integer

        Public ReadOnly Property Description As String
            Get
                Return _description
            End Get
        End Property
        Private _description As String

        ''' <summary>
        ''' Reachable only through IComboCheckedList, because explicit interface members are private
        ''' here; both this member and the Code member below return the user name.
        ''' </summary>
        Private ReadOnly Property IComboCheckedList_Description As String Implements IComboCheckedList.Description
            Get
                Return Description
            End Get
        End Property

        Private ReadOnly Property IComboCheckedList_Code As String Implements IComboCheckedList.Code
            Get
                Return Description
            End Get
        End Property

        Public ReadOnly Property Active As Boolean Implements IComboCheckedList.Active
            Get
                Return _active
            End Get
        End Property
        Private _active As Boolean

        Private Sub New()
            ' Require use of Factory methods
        End Sub

        Friend Shared Function GetObject(dr As ExtendedSafeDataReader) As UserLookupInfo
            Return DataPortal.FetchChild(Of UserLookupInfo)(dr)
        End Function

        ''' <summary>
        ''' Runs on the reader's current row; each column name must match one selected by
        ''' UserLookupInfoList.
        ''' </summary>
        Private Sub Child_Fetch(dr As ExtendedSafeDataReader)
            With dr
                _Id = .GetInteger("UserId")
                _description = .GetString("UserName")
                _active = .GetBoolean("IsActive")
            End With
        End Sub

    End Class

End Namespace
