' Holds one sort code as a read-only checked-combo item. An item is either read from a reader row
' through GetObject and the child data portal, or built by NewObject as a "(None)" entry. No
' active column is read, and Active always returns True, so every item counts as active.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Data.SqlClient
Imports Csla

Namespace Reporting.Inventory
    <Serializable()> _
    Public NotInheritable Class SortCodeLookupInfo
        Inherits CalvefenReadOnlyBase(Of SortCodeLookupInfo)
        Implements IComboCheckedList

        Private _Id As Integer
        Private _code As String
        Private _description As String

        Public Overrides ReadOnly Property Id As Integer Implements IComboCheckedList.Id
            Get
                Return _Id
            End Get
        End Property

        Public ReadOnly Property Code As String Implements IComboCheckedList.Code
            Get
                Return _code
            End Get
        End Property

        Public ReadOnly Property Description As String Implements IComboCheckedList.Description
            Get
                Return _description
            End Get
        End Property

        Public ReadOnly Property Active As Boolean Implements IComboCheckedList.Active
            Get
                Return True
            End Get
        End Property

#Region " Factory Methods "

        Private Sub New()
            ' prevent direct creation
        End Sub

        ''' <summary>
        ''' Builds the "(None)" placeholder directly, without the data portal. It gets id -1 and the
        ''' same text for both code and description; SortCodeLookupInfoList adds it ahead of the
        ''' fetched rows.
        ''' </summary>
        Friend Shared Function NewObject() As SortCodeLookupInfo
            Dim none As New SortCodeLookupInfo
            none._Id = -1
            none._code = "(None)"
            none._description = "(None)"

            Return none
        End Function

        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As SortCodeLookupInfo

            Return DataPortal.FetchChild(Of SortCodeLookupInfo)(dr)

        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Only three columns are read, matching the list's SELECT, which has no active column. The
        ''' current row is read without advancing the reader.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            With edr
                _Id = .GetInteger("SortCodeId")
                _code = .GetString("Code")
                _description = .GetString("Description")
            End With

        End Sub

#End Region

    End Class

End Namespace
