' Holds one sort code row as a read-only lookup item for checked combo lists, with an id, code and
' description. There is no stored active flag: Active always returns True, and the list loads only
' rows marked AccountActive. NewObject builds the "(None)" placeholder with Id -1. GetObject sends
' the reader through the data portal, and Child_Fetch copies SortCodeId, Code and Description.
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions

Namespace Reporting.GeneralLedger

    <Serializable()> _
    Public NotInheritable Class SortCodeLookupInfo
        Inherits Core.CalvefenReadOnlyBase(Of SortCodeLookupInfo)
        Implements IComboCheckedList

#Region " Properties and Methods "

        Public Overrides ReadOnly Property Id() As Integer Implements IComboCheckedList.Id
            Get
                Return _Id
            End Get
        End Property
        Private _Id As Integer

        Public ReadOnly Property Code() As String Implements IComboCheckedList.Code
            Get
                Return _code
            End Get
        End Property
        Private _code As String

        Public ReadOnly Property Description() As String Implements IComboCheckedList.Description
            Get
                Return _description
            End Get
        End Property
        Private _description As String

        ''' <summary>
        ''' Fixed at True for every item, the placeholder included; no column is read for it.
        ''' </summary>
        Public ReadOnly Property Active() As Boolean Implements IComboCheckedList.Active
            Get
                Return True
            End Get
        End Property

#End Region

#Region " Data Access "

        Private Sub New()
            ' require use of factory methods
        End Sub

        Friend Shared Function NewObject() As SortCodeLookupInfo

            Dim info As New SortCodeLookupInfo()
            With info
                ._Id = -1
                ._code = "(None)"
                ._description = "(None)"
            End With
            Return info

        End Function

        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As SortCodeLookupInfo

            Return DataPortal.FetchChild(Of SortCodeLookupInfo)(dr)

        End Function

        ''' <summary>
        ''' Reads only the reader's current row; the caller moves the reader forward before each
        ''' call.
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
