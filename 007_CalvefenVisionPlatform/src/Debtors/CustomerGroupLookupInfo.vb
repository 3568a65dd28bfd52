' Represents one customer group as a small lookup item carrying id, code, description and active
' flag, serving both the ILookupInfo and IWebLookupInfo contracts. Items are normally read from a
' data reader row by the lookup list. GetAllObject instead builds a fixed entry that stands for
' all groups.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla
Imports System.ComponentModel.DataAnnotations

Namespace Debtors
<Serializable()> _
Public NotInheritable Class CustomerGroupLookupInfo
    Inherits CalvefenReadOnlyBase(Of CustomerGroupLookupInfo)
    Implements ILookupInfo, IWebLookupInfo


#Region "Business Methods"
    Private _Id As Integer
    ''' <summary>
    ''' One property satisfies the Id member of both interfaces. Code and Description do the same,
    ''' while Active belongs only to IWebLookupInfo.
    ''' </summary>
    Public Overrides ReadOnly Property Id() As Integer Implements ILookupInfo.Id, IWebLookupInfo.Id
        Get
            Return _Id
        End Get
    End Property
    Private _code As String
    Public ReadOnly Property Code() As String Implements ILookupInfo.Code, IWebLookupInfo.Code
        Get
            Return _code
        End Get
    End Property
    Private _description As String
    Public ReadOnly Property Description() As String Implements ILookupInfo.Description, IWebLookupInfo.Description
        Get
            Return _description
        End Get
    End Property
    Private _active As Boolean
    Public ReadOnly Property Active() As Boolean Implements IWebLookupInfo.Active
        Get
            Return _active
        End Get
    End Property

#Region "Factory Methods"
    Private Sub New()
            ' Prevent Direct Creation
    End Sub
    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As CustomerGroupLookupInfo
            Return DataPortal.FetchChild(Of CustomerGroupLookupInfo)(dr)
        End Function

    ''' <summary>
    ''' Built directly through the private constructor without touching the database. Its id -1 and
    ''' code "0" set it apart from fetched rows as long as no stored group uses those values.
    ''' </summary>
    Public Shared Function GetAllObject() As CustomerGroupLookupInfo
        Return New CustomerGroupLookupInfo(-1, "0", "All Customer Groups", True)
    End Function
    Private Sub New(id As Integer, code As String, description As String, active As Boolean)
        _Id = id
        _code = code
        _description = description
        _active = active
    End Sub

#End Region

#Region "Data Access"

    ''' <summary>
    ''' Reads only the four columns the lookup list selects. The caller positions the reader, and it
    ''' is not advanced here.
    ''' </summary>
    Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
        With edr
            _Id = .GetInteger("CustomerGroupId")
            _code = .GetString("Code")
            _description = .GetString("Description")
            _active = .GetBoolean("IsActive")
        End With
    End Sub

#End Region

#End Region

End Class
End Namespace
