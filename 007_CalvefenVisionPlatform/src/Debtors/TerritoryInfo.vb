Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports System.Data.SqlClient

Namespace Debtors

    ''' <summary>
    ''' Contains read only business data for a territory
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable()>
    Public Class TerritoryInfo
        Inherits CalvefenReadOnlyBase(Of TerritoryInfo)


#Region " Privates "
        ''' <summary>
        ''' These fields are set only by Child_Fetch and have no setters, so an instance does not
        ''' change after it is loaded.
        ''' </summary>
        Private _Id As Integer
        Private _code As String
        Private _description As String
        Private _isActive As Boolean
#End Region

#Region " Property Methods "

#Region " Id "

        Public Overrides ReadOnly Property Id As Integer
            Get
                Return _Id
            End Get
        End Property

#End Region

#Region " Property: Code "

        Public ReadOnly Property Code() As String
            Get
                Return _code
            End Get
        End Property

#End Region

#Region " Property: Description "

        Public ReadOnly Property Description() As String
            Get
                Return _description
            End Get
        End Property

#End Region

#Region " IsActive "
        ''' <summary>
        ''' Flags the read only object's activation status
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property IsActive() As Boolean
            Get
                Return _isActive
            End Get
        End Property
#End Region

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Constructor should only be called through GetObject
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub New()
            'use the factory method
        End Sub

        ''' <summary>
        ''' Called by the list while it reads rows. FetchChild runs Child_Fetch on the reader's
        ''' current row, so the caller must have called Read and received True first.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As Calvefen.Vision.Platform.Core.Data.ExtendedSafeDataReader) As TerritoryInfo
            Return DataPortal.FetchChild(Of TerritoryInfo)(dr)
        End Function

#End Region

#Region " Data Access "
  
        ''' <summary>
        ''' Reads the TerritoryId, Code, Description and IsActive columns. These are exactly the
        ''' columns the TerritoryInfoList query selects, so the two must change together.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As Calvefen.Vision.Platform.Core.Data.ExtendedSafeDataReader)
            With edr
                _Id = .GetInteger("TerritoryId")
                _code = .GetString("Code")
                _description = .GetString("Description")
                _isActive = .GetBoolean("IsActive")
            End With
        End Sub

#End Region

    End Class

End Namespace
