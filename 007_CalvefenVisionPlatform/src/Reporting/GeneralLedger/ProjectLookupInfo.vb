' Holds one project row as a read-only lookup item with an id, code, description and active flag
' for checked combo lists. NewObject builds a placeholder with Id -1, the text "(None)" as both
' code and description, and marked as active. GetObject sends the reader through the data portal,
' and Child_Fetch copies the current row's ProjectId, Code, Description and IsActive.
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions

Namespace Reporting.GeneralLedger

    <Serializable()>
    Public NotInheritable Class ProjectLookupInfo
        Inherits Core.CalvefenReadOnlyBase(Of ProjectLookupInfo)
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

        ''' <summary>
        ''' Built directly with New rather than through the data portal, because its values are
        ''' fixed and nothing is read from the database.
        ''' </summary>
        Friend Shared Function NewObject() As ProjectLookupInfo

            Dim info As New ProjectLookupInfo()
            With info
                ._Id = -1
                ._code = "(None)"
                ._description = "(None)"
                ._active = True
            End With
            Return info

        End Function

        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As ProjectLookupInfo

            Return DataPortal.FetchChild(Of ProjectLookupInfo)(edr)

        End Function

        ''' <summary>
        ''' Reads only the reader's current row; the caller moves the reader forward before each
        ''' call.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                _Id = .GetInteger("ProjectId")
                _code = .GetString("Code")
                _description = .GetString("Description")
                _active = .GetBoolean("IsActive")
            End With
        End Sub

#End Region

    End Class
End Namespace
