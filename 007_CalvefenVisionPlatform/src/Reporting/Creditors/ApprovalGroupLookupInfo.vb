' Holds one approval group row as a read-only item for a checked-combo lookup.
' ApprovalGroupLookupInfoList calls GetObject once per reader row. GetObject hands the reader to
' CSLA's child data portal, and Child_Fetch copies the id, description and active flag into
' private fields. The properties return those fields unchanged.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Data.SqlClient
Imports Csla


Namespace Reporting.Creditors
    <Serializable()> _
    Public NotInheritable Class ApprovalGroupLookupInfo
        Inherits CalvefenReadOnlyBase(Of ApprovalGroupLookupInfo)
        Implements IComboCheckedList

        Private _Id As Integer
        Private _description As String
        Private _active As Boolean

        Public Overrides ReadOnly Property Id As Integer Implements IComboCheckedList.Id
            Get
                Return _Id
            End Get
        End Property

        ''' <summary>
        ''' Description answers both the Description and the Code members of IComboCheckedList, so
        ''' both show the description text. The Code column that the list query selects is never
        ''' read here.
        ''' </summary>
        Public ReadOnly Property Description As String Implements IComboCheckedList.Description, IComboCheckedList.Code
            Get
                Return _description
            End Get
        End Property

        Public ReadOnly Property Active As Boolean Implements IComboCheckedList.Active
            Get
                Return _active
            End Get
        End Property

#Region " Factory Methods "

        Private Sub New()
            ' prevent direct creation
        End Sub


        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As ApprovalGroupLookupInfo

            Return DataPortal.FetchChild(Of ApprovalGroupLookupInfo)(dr)

        End Function

#End Region

#Region " Server Side Data Access "

        ''' <summary>
        ''' Reads only the current row and never advances the reader; the calling list owns the Read
        ''' loop and the reader's lifetime.
        ''' </summary>
        Private Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)

            With dr
                _Id = .GetInteger("ApprovalGroupId")
                _description = .GetString("Description")
                _active = .GetBoolean("IsActive")
            End With

        End Sub

#End Region
    End Class
End Namespace
