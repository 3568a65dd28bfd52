' Represents one price scale row as a read-only item for a checked-combo lookup.
' PriceScaleLookupInfoList calls GetObject for each reader row, which passes the reader to CSLA's
' child data portal. Child_Fetch then copies the id, code, description and active flag into
' private fields, and the properties expose them unchanged.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Data.SqlClient
Imports Csla

Namespace Reporting.Inventory
    <Serializable()> _
    Public NotInheritable Class PriceScaleLookupInfo
        Inherits CalvefenReadOnlyBase(Of PriceScaleLookupInfo)
        Implements IComboCheckedList

        Private _Id As Integer
        Private _Code As String
        Private _Description As String
        Private _Active As Boolean

        ''' <summary>
        ''' Overrides the base Id and also serves IComboCheckedList.Id, so both return the
        ''' PriceScaleId column value.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer Implements IComboCheckedList.Id
            Get
                Return _Id
            End Get
        End Property

        Public ReadOnly Property Code As String Implements IComboCheckedList.Code
            Get
                Return _Code
            End Get
        End Property

        Public ReadOnly Property Description As String Implements IComboCheckedList.Description
            Get
                Return _Description
            End Get
        End Property

        Public ReadOnly Property Active As Boolean Implements IComboCheckedList.Active
            Get
                Return _Active
            End Get
        End Property

#Region " Factory Methods "

        Private Sub New()
            ' prevent direct creation
        End Sub

        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As PriceScaleLookupInfo

            Return DataPortal.FetchChild(Of PriceScaleLookupInfo)(edr)

        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Reads the current row without advancing the reader; the list's loop owns Read and
        ''' disposes the reader.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            _Id = edr.GetInteger("PriceScaleId")
            _Code = edr.GetString("Code")
            _Description = edr.GetString("Description")
            ' Active mirrors the stored IsActive flag, so inactive scales still reach the list and
            ' filtering is left to the consumer.
            _Active = edr.GetBoolean("IsActive")

        End Sub

#End Region

    End Class

End Namespace
