' Represents one approval group as a read-only record of id, code, description and active flag. It
' is filled from a single row of a data reader that the caller has already positioned. Instances
' come only through GetObject, which goes through the CSLA data portal's child fetch into
' Child_Fetch, and ApprovalGroupInfoList calls it once per row.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Creditors
<Serializable()>
Public Class ApprovalGroupInfo
    Inherits CalvefenReadOnlyBase(Of ApprovalGroupInfo)

#Region "Properties"

    Private _Id As Integer
    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return _Id
        End Get
    End Property

    Private _Code As String
    Public ReadOnly Property Code() As String
        Get
            Return _Code
        End Get
    End Property

    Private _Description As String
    Public ReadOnly Property Description() As String
        Get
            Return _Description
        End Get
    End Property

    Private _Active As Boolean
    Public ReadOnly Property Active() As Boolean
        Get
            Return _Active
        End Get
    End Property

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Public constructors are explicitly disabled to prevent public instance.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub New()
    End Sub

#End Region

#Region "Factory Methods"

    ''' <summary>
    ''' Friend, so only code in this assembly, such as the list's fetch loop, can build instances.
    ''' The reader is not advanced here.
    ''' </summary>
    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As ApprovalGroupInfo
        Return DataPortal.FetchChild(Of ApprovalGroupInfo)(dr)
    End Function

#End Region

#Region "DataPortal Implementation"

    Private Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)

        ' Read the object from the data reader
        With dr
            ' Reads the current row only, so these column names must exist in whatever result set
            ' the caller opened.
            _Id = .GetInteger("ApprovalGroupId")
            _Code = .GetString("Code")
            _Description = .GetString("Description")
            _Active = .GetBoolean("IsActive")
        End With

    End Sub

#End Region

End Class
End Namespace
