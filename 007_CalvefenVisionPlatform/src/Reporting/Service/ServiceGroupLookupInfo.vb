' Holds a read-only service group row that implements IComboCheckedList, so the row can fill a
' checked lookup list. Each instance is built by GetObject through DataPortal.FetchChild, and
' Child_Fetch then copies the current reader row into the four private fields. The properties only
' read those fields back.
Imports System
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data

Namespace Reporting.Service

''' <summary>
''' ServiceGroupLookupInfo (read only object).
''' </summary>
<Serializable()> _
Public NotInheritable Class ServiceGroupLookupInfo
    Inherits Core.CalvefenReadOnlyBase(Of ServiceGroupLookupInfo)
    Implements IComboCheckedList

#Region " Business Properties "

    Private _Id As Integer
    Private _description As String
    Private _code As String
    Private _active As Boolean

    Public Overrides ReadOnly Property Id() As Integer Implements IComboCheckedList.Id
        Get
            Return _Id
        End Get
    End Property

    Public ReadOnly Property Description() As String Implements IComboCheckedList.Description
        Get
            Return _description
        End Get
    End Property

    Public ReadOnly Property Code() As String Implements IComboCheckedList.Code
        Get
            Return _code
        End Get
    End Property

    Public ReadOnly Property Active() As Boolean Implements IComboCheckedList.Active
        Get
            Return _active
        End Get
    End Property

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' The private constructor means the only way to get an instance is GetObject, so every
    ''' instance is filled from a reader row.
    ''' </summary>
    Private Sub New()
        ' prevent direct creation
    End Sub

    ''' <summary>
    ''' The reader must already be positioned on a row; FetchChild runs Child_Fetch on that row
    ''' without moving the reader forward.
    ''' </summary>
    Friend Shared Function GetObject(ByVal edr As Core.Data.ExtendedSafeDataReader) As ServiceGroupLookupInfo
        Return DataPortal.FetchChild(Of ServiceGroupLookupInfo)(edr)
    End Function

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Reads the columns ServiceGroupId, Code, Description and IsActive by name, which the list's
    ''' SELECT must return; a renamed column there breaks this fetch.
    ''' </summary>
    Private Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader)
        With edr
            _Id = .GetInteger("ServiceGroupId")
            _code = .GetString("Code")
            _description = .GetString("Description")
            _active = .GetBoolean("IsActive")
        End With
    End Sub

#End Region

End Class
End Namespace
