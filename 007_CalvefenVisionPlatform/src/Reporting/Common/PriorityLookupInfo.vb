' Holds one priority as a read-only lookup item. It is either loaded from a data-reader row
' through GetObject or built as a "(None)" placeholder through NewObject. Child_Fetch fills the
' Id, code and description from the row, and Active is fixed at True for every item.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Reporting.Common

    <Serializable()>
    Public Class PriorityLookupInfo : Inherits CalvefenReadOnlyBase(Of PriorityLookupInfo) : Implements IComboCheckedList

#Region "    Business Properties and Methods    "

        Private _Id As Integer
        Public Overrides ReadOnly Property Id As Integer Implements IComboCheckedList.Id
            Get
                Return _Id
            End Get
        End Property

        Private _code As String
        Public ReadOnly Property Code As String Implements IComboCheckedList.Code
            Get
                Return _code
            End Get
        End Property

        Private _description As String
        Public ReadOnly Property Description As String Implements IComboCheckedList.Description
            Get
                Return _description
            End Get
        End Property

        ''' <summary>
        ''' No active flag is read from the row, so every priority counts as active, including the
        ''' placeholder.
        ''' </summary>
        Public ReadOnly Property Active() As Boolean Implements IComboCheckedList.Active
            Get
                Return True
            End Get
        End Property

#End Region

#Region "    Constructor   "

        Private Sub New()
            ' use factory methods and do not use direct creation.
        End Sub

        Friend Shared Function GetObject(edr As ExtendedSafeDataReader) As PriorityLookupInfo
            Return DataPortal.FetchChild(Of PriorityLookupInfo)(edr)
        End Function

        ''' <summary>
        ''' Bypasses the data portal. The Id of -1 and the "(None)" text mark an empty choice for
        ''' the head of a list.
        ''' </summary>
        Friend Shared Function NewObject() As PriorityLookupInfo
            Dim o As New PriorityLookupInfo()

            o._Id = -1
            o._code = "(None)"
            o._description = "(None)"

            Return o
        End Function

#End Region

#Region "    Data Access    "

        Private Sub Child_Fetch(edr As ExtendedSafeDataReader)
            With edr
                ' The current row must have PriorityId, Code and Description columns.
                _Id = .GetInteger("PriorityId")
                _code = .GetString("Code")
                _description = .GetString("Description")
            End With
        End Sub

#End Region

    End Class

End Namespace
