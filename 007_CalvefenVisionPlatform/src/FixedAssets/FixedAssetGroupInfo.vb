' A lightweight read-only summary of one fixed asset group, holding only its key, code,
' description and active flag. It is filled through the CSLA child data portal from the current
' row of a reader that is already open, so a list loader can build one instance per row without a
' further query.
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
Public NotInheritable Class FixedAssetGroupInfo : Inherits CalvefenReadOnlyBase(Of FixedAssetGroupInfo)

#Region " Business Properties and Methods "

    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return _Id
        End Get
    End Property

    Public ReadOnly Property Code() As String
        Get
            Return _code
        End Get
    End Property

    Public ReadOnly Property Description() As String
        Get
            Return _description
        End Get
    End Property

    Public ReadOnly Property Active() As Boolean
        Get
            Return _active
        End Get
    End Property

#End Region

#Region " Factory Methods"

    ''' <summary>
    ''' Plain fields rather than registered properties: Child_Fetch writes them directly and the
    ''' getters return them.
    ''' </summary>
    Private _Id As Integer
    Private _code As String
    Private _description As String
    Private _active As Boolean

    Private Sub New()
        ' require use of factory methods
    End Sub

    ''' <summary>
    ''' Friend, so only code in this assembly, such as the list loader, can create instances.
    ''' FetchChild passes dr on to Child_Fetch.
    ''' </summary>
    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As FixedAssetGroupInfo

        Return DataPortal.FetchChild(Of FixedAssetGroupInfo)( _
                                                                dr _
                                                             )

    End Function

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Reads the current row only and never calls Read, so the caller must already have moved the
    ''' reader onto a row.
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
