' Holds the identifier, code, description and active flag of one [fa].[MaintenanceType] row as an
' immutable lookup item exposed through IWebLookupInfo. A list filling itself from a reader calls
' GetObject, and the CSLA child data portal creates the instance and runs Child_Fetch on the
' current row.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace FixedAssets
    ''' <summary>
    ''' Represents a maintenance type
    ''' LookupInfo object to support child-parent relationships.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class MaintenanceTypeLookupInfo
        Inherits CalvefenReadOnlyBase(Of MaintenanceTypeLookupInfo)
        Implements IWebLookupInfo

#Region " Business Methods "

        ''' <summary>
        ''' Child_Fetch is the only code that writes these fields, and the read-only properties map
        ''' them one-to-one onto IWebLookupInfo.
        ''' </summary>
        Private _Id As Integer
        Private _code As String
        Private _description As String
        Private _active As Boolean

        Public Overrides ReadOnly Property Id() As Integer Implements IWebLookupInfo.Id
            Get
                Return _Id
            End Get
        End Property

        Public ReadOnly Property Code() As String Implements IWebLookupInfo.Code
            Get
                Return _code
            End Get
        End Property

        Public ReadOnly Property Description() As String Implements IWebLookupInfo.Description
            Get
                Return _description
            End Get
        End Property

        Public ReadOnly Property Active() As Boolean Implements IWebLookupInfo.Active
            Get
                Return _active
            End Get
        End Property

#End Region

#Region " Factory Methods "

        Private Sub New()
            ' Prevent direct creation of objects
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Loads a MaintenanceTypeLookupInfo object from the database.
        ''' </summary>
        ''' <param name="dr">The data reader.</param>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As MaintenanceTypeLookupInfo
            ' The reader must already be on a row, because Child_Fetch reads the current row and
            ' never calls Read.
            Return DataPortal.FetchChild(Of MaintenanceTypeLookupInfo)(dr)
        End Function

        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                ' These are the same four columns MaintenanceTypeInfo reads, so either class can
                ' be built from the same query result.
                _Id = .GetInteger("MaintenanceTypeId")
                _code = .GetString("Code")
                _description = .GetString("Description")
                _active = .GetBoolean("IsActive")
            End With
        End Sub

#End Region

    End Class

End Namespace
