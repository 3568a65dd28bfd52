' Holds one product group row as a read-only item for a checked-combo lookup.
' ProductGroupLookupInfoList passes each reader row to GetObject, which goes through CSLA's child
' data portal to Child_Fetch. Child_Fetch copies the four columns into private fields, and the
' properties return them as stored.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Data.SqlClient
Imports Csla

Namespace Reporting.Inventory
    <Serializable()> _
    Public NotInheritable Class ProductGroupLookupInfo
        Inherits CalvefenReadOnlyBase(Of ProductGroupLookupInfo)
        Implements IComboCheckedList

        Private _Id As Integer
        Private _code As String
        Private _description As String
        Private _active As Boolean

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

        ''' <summary>
        ''' Active reflects the stored IsActive flag, so inactive groups still come back from the
        ''' list and the flag is left for the consumer to use.
        ''' </summary>
        Public ReadOnly Property Active As Boolean Implements IComboCheckedList.Active
            Get
                Return _active
            End Get
        End Property

#Region " Factory Methods "

        Private Sub New()
            ' prevent direct creation
        End Sub

        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As ProductGroupLookupInfo
            Return DataPortal.FetchChild(Of ProductGroupLookupInfo)(dr)

        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' These column names must match the list's SELECT, which returns ProductGroupId, Code,
        ''' Description and IsActive. The current row is read without advancing the reader.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            With edr
                _Id = .GetInteger("ProductGroupId")
                _code = .GetString("Code")
                _description = .GetString("Description")
                _active = .GetBoolean("IsActive")
            End With

        End Sub

#End Region

    End Class

End Namespace
