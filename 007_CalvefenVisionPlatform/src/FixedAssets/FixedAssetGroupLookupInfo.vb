' A read-only lookup item for a fixed asset group, exposing its key, code, description and active
' flag through ILookupInfo and IWebLookupInfo. Items come either from a reader row through the
' child data portal or from GetAllObject, which builds an entry covering all groups in memory
' without a query.
Imports System.ComponentModel.DataAnnotations
Imports System.Text
Imports Csla
Imports Csla.Rules
Imports Csla.Rules.CommonRules
Imports Calvefen.Vision.Platform.Core.Controls
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Extensions
Imports Calvefen.Vision.Platform.Core.Resources
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Calvefen.Vision.Platform.FixedAssets
Imports Calvefen.Vision.Platform.Core

Namespace FixedAssets

<Serializable()> _
Public NotInheritable Class FixedAssetGroupLookupInfo : Inherits CalvefenReadOnlyBase(Of FixedAssetGroupLookupInfo) : Implements ILookupInfo, IWebLookupInfo

#Region " Business Properties and Methods "

    ''' <summary>
    ''' One property satisfies Id on both interfaces.
    ''' </summary>
    Public Overrides ReadOnly Property Id() As Integer Implements ILookupInfo.Id, IWebLookupInfo.Id
        Get
            Return _Id
        End Get
    End Property

    Public ReadOnly Property Code() As String Implements ILookupInfo.Code, IWebLookupInfo.Code
        Get
            Return _code
        End Get
    End Property

    Public ReadOnly Property Description() As String Implements ILookupInfo.Description, IWebLookupInfo.Description
        Get
            Return _description
        End Get
    End Property

    ''' <summary>
    ''' Implements only IWebLookupInfo.Active; ILookupInfo gets no Active member from this class.
    ''' </summary>
    Public ReadOnly Property Active() As Boolean Implements IWebLookupInfo.Active
        Get
            Return _active
        End Get
    End Property

#End Region

#Region " Factory Methods and private Constructor"

    Dim _Id As Integer
    Dim _code As String
    Dim _description As String
    Dim _active As Boolean

    Private Sub New()

        ' require use of factory methods
    End Sub

    ''' <summary>
    ''' Friend child factory. Child_Fetch copies the reader's current row, so the caller must have
    ''' advanced the reader first.
    ''' </summary>
    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As FixedAssetGroupLookupInfo

        Return DataPortal.FetchChild(Of FixedAssetGroupLookupInfo)( _
                                                                        dr _
                                                                   )

    End Function

    ''' <summary>
    ''' Returns a new instance on every call, with Id -1, code "0", the description "All Fixed Asset
    ''' Groups" and Active True. It is built through the private constructor, so it never touches
    ''' the database, and its description marks it as the choice that covers every group.
    ''' </summary>
    Public Shared Function GetAllObject() As FixedAssetGroupLookupInfo
        Return New FixedAssetGroupLookupInfo(-1, "0", "All Fixed Asset Groups", True)
    End Function

    ''' <summary>
    ''' Used only by GetAllObject; the data portal creates instances through the parameterless
    ''' constructor instead.
    ''' </summary>
    Private Sub New(ByVal id As Integer, ByVal code As String, ByVal description As String, ByVal active As Boolean)

        _Id = id
        _code = code
        _description = description
        _active = active

    End Sub

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Reads the current row without advancing the reader, using the same columns as
    ''' FixedAssetGroupInfo.
    ''' </summary>
    Private Shadows Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

        With edr
            Me._Id = .GetInteger("FixedAssetGroupId")
            Me._code = .GetString("Code")
            Me._description = .GetString("Description")
            Me._active = .GetBoolean("IsActive")
        End With

    End Sub

#End Region

End Class

End Namespace
