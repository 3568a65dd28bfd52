' Holds one maintenance type row (Id, code, description and active flag) as an immutable item that
' MaintenanceTypeInfoList builds while walking a data reader. GetObject passes the reader to the
' CSLA child data portal, which creates the instance through the private constructor and calls
' Child_Fetch to copy the current row's columns into the private fields.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace FixedAssets
    ''' <summary>
    ''' Represents a maintenance type
    ''' LookupInfo object to support child-parent relationships.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class MaintenanceTypeInfo
        Inherits CalvefenReadOnlyBase(Of MaintenanceTypeInfo)

#Region " Business Methods "

        ''' <summary>
        ''' These are plain fields rather than managed properties; only Child_Fetch writes them, so
        ''' the values do not change after loading.
        ''' </summary>
        Private _Id As Integer
        Private _code As String
        Private _description As String
        Private _active As Boolean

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

#Region " Factory Methods "

        Private Sub New()
            ' Prevent direct creation of objects
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Loads a MaintenanceTypeInfo object from the database.
        ''' </summary>
        ''' <param name="dr">The data reader.</param>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As MaintenanceTypeInfo
            Return DataPortal.FetchChild(Of MaintenanceTypeInfo)(dr)
        End Function

        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                ' Reads from whatever row the reader is positioned on, since the caller advances
                ' it; the key column is MaintenanceTypeId.
                _Id = .GetInteger("MaintenanceTypeId")
                _code = .GetString("Code")
                _description = .GetString("Description")
                _active = .GetBoolean("IsActive")
            End With
        End Sub

#End Region

    End Class

End Namespace
