' Holds one account type row as a read-only lookup item for checked combo lists, exposing its id,
' name and active flag through IComboCheckedList. Items are created only by the list class through
' GetObject. GetObject hands the open reader to the CSLA data portal, and Child_Fetch copies the
' current row's AccountTypeId, Name and IsActive into private fields.
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions

Namespace Reporting.GeneralLedger

    <Serializable()> _
    Public NotInheritable Class AccountTypeLookupInfo
        Inherits Core.CalvefenReadOnlyBase(Of AccountTypeLookupInfo)
        Implements IComboCheckedList

#Region " Properties and Methods "

        Public Overrides ReadOnly Property Id() As Integer Implements IComboCheckedList.Id
            Get
                Return _Id
            End Get
        End Property
        Private _Id As Integer

        ''' <summary>
        ''' The one name value serves as both the interface's Code and its Description, since the
        ''' query reads only a Name column and no separate code.
        ''' </summary>
        Public ReadOnly Property Description() As String Implements IComboCheckedList.Code, IComboCheckedList.Description
            Get
                Return _Description
            End Get
        End Property
        Private _Description As String

        Public ReadOnly Property Active() As Boolean Implements IComboCheckedList.Active
            Get
                Return _active
            End Get
        End Property
        Private _active As Boolean

#End Region

#Region " Data Access "

        Private Sub New()
            ' require use of factory methods
        End Sub

        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As AccountTypeLookupInfo

            Return DataPortal.FetchChild(Of AccountTypeLookupInfo)(dr)

        End Function

        Private Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)
            With dr
                _Id = .GetInteger("AccountTypeId")
                _Description = .GetString("Name")
                _active = .GetBoolean("IsActive")
            End With
        End Sub

#End Region

    End Class
End Namespace
