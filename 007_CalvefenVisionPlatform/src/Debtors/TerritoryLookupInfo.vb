Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports System.Data.SqlClient

Namespace Debtors

    ''' <summary>
    ''' Provides a read only Territory Object to be used as a LookupInfo containing a minimal amount of needed values 
    ''' </summary>
    ''' <remarks>
    '''*** MUST *** be a ReadOnlyBase object, you should not update a LookupInfoList 
    ''' </remarks>
    <Serializable()>
    Public NotInheritable Class TerritoryLookupInfo
        Inherits CalvefenReadOnlyBase(Of TerritoryLookupInfo)
        Implements ILookupInfo, IWebLookupInfo

#Region " Private Fields "

        Private _Id As Integer
        Private _code As String
        Private _description As String
        Private _isActive As Boolean

#End Region

#Region " Public Properties "
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return _Id
            End Get
        End Property

        Private ReadOnly Property ILookupInfo_Id As Integer Implements ILookupInfo.Id
            Get
                Return Id
            End Get
        End Property

        Private ReadOnly Property IWebLookupInfo_Id As Integer Implements IWebLookupInfo.Id
            Get
                Return Id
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

        Public ReadOnly Property Active As Boolean Implements IWebLookupInfo.Active
            Get
                Return _isActive
            End Get
        End Property

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Constructor should only be called through GetObject
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub New()
            'leave private to enforce use of the factory method
        End Sub

        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As TerritoryLookupInfo
            Return DataPortal.FetchChild(Of TerritoryLookupInfo)(dr)
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Populate the property values with the returned data
        ''' </summary>
        ''' <param name="edr"></param>
        ''' <remarks></remarks>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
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
