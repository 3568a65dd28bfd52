Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports System.Data.SqlClient

Namespace Inventory

    ''' <summary>
    ''' Provides a read only Search Default Object
    '''     ***this object should only be used to provide info only once data has been saved. 
    ''' </summary>
    ''' <remarks>
    '''*** MUST *** be a ReadOnlyBase object, you should not update an InfoList, Use CalvefenBusinessBase for objects you intend to update
    ''' </remarks>
    <Serializable()>
    Public NotInheritable Class SearchDefaultInfo
        Inherits CalvefenReadOnlyBase(Of SearchDefaultInfo)

#Region " Private Fields "
        Private _Id As Integer
        Private _Type As String
        Private _Priority As Integer
        Private _IsActive As Boolean
#End Region ' End Private Fields 

#Region " Public Properties "

        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return _Id
            End Get
        End Property

        Public ReadOnly Property Type() As String
            Get
                Return _Type
            End Get
        End Property

        Public ReadOnly Property Priority() As Integer
            Get
                Return _Priority
            End Get
        End Property

        Public ReadOnly Property IsActive() As Boolean
            Get
                Return _IsActive
            End Get
        End Property
#End Region ' End Properties 

#Region " Factory Methods "

        Private Sub New()
            ' require use of factory methods
        End Sub

        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As SearchDefaultInfo
            Return DataPortal.FetchChild(Of SearchDefaultInfo)(edr)
        End Function

#End Region ' End Factory Methods


#Region " Data Access "
    
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                _Id = .GetInteger("SearchDefaultId")
                _Type = .GetString("Type")
                _Priority = .GetInteger("Priority")
                _IsActive = .GetBoolean("IsActive")
            End With
        End Sub

#End Region

    End Class

End Namespace
