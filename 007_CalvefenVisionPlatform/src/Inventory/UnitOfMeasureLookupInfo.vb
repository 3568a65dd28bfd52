' Represents one read-only lookup entry for a unit of measure, filled from a single data reader
' row while UnitOfMeasureLookupInfoList loads. The entry holds the Id, code, description, active
' flag and base unit Id, and it exposes the code through the lookup interface.
Imports Csla

Namespace Inventory

    <Serializable()> _
    Public NotInheritable Class UnitOfMeasureLookupInfo
        Inherits Core.CalvefenReadOnlyBase(Of UnitOfMeasureLookupInfo)
        Implements ILookupInfo

#Region " Properties "
        Public Overrides ReadOnly Property Id As Integer Implements ILookupInfo.Id
        ''' <summary>
        ''' Implements both ILookupInfo.Code and ILookupInfo.Description, so anything reading the
        ''' interface's Description gets the code rather than the Description property.
        ''' </summary>
        Public ReadOnly Property Code As String Implements ILookupInfo.Code, ILookupInfo.Description
        Public ReadOnly Property Description As String
        Public ReadOnly Property Active As Boolean
        Public ReadOnly Property BaseUnitOfMeasure As Integer
#End Region

#Region " Factory Methods "

        Private Sub New()
            ' do nothing
        End Sub

        Friend Shared Function GetObject(ByVal edr As Core.Data.ExtendedSafeDataReader) As UnitOfMeasureLookupInfo
            Return DataPortal.FetchChild(Of UnitOfMeasureLookupInfo)(edr)
        End Function

#End Region

#Region " Child Data Access "

        Private Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader)

            With edr
                ' Assigns the backing fields of the read-only auto-properties directly. The column
                ' names must match the list query, where BaseUnitOfMeasureId is an alias for a
                ' function result.
                _Id = .GetInteger("UnitOfMeasureId")
                _Code = .GetString("Code")
                _Description = .GetString("Description")
                _Active = .GetBoolean("IsActive")
                _BaseUnitOfMeasure = .GetInteger("BaseUnitOfMeasureId")
            End With

        End Sub

#End Region

    End Class

End Namespace
