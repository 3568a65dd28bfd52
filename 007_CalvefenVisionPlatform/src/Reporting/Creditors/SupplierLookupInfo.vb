' Represents one supplier as a read-only entry for a checked combo list, exposing its ID, code,
' name as Description, and active flag. Entries are built only through GetObject, which the data
' portal routes to Child_Fetch to copy the reader's current row into the private fields.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data

Namespace Reporting.Creditors

    <Serializable()> _
    Public NotInheritable Class SupplierLookupInfo
        Inherits Core.CalvefenReadOnlyBase(Of SupplierLookupInfo)
        Implements IComboCheckedList


#Region " Properties "

        Private _Id As Int32
        Public Overrides ReadOnly Property Id() As Int32 Implements IComboCheckedList.Id
            Get
                Return _Id
            End Get
        End Property

        Private _code As String
        Public ReadOnly Property Code() As String Implements IComboCheckedList.Code
            Get
                Return _code
            End Get
        End Property
        Private _description As String
        Public ReadOnly Property Description() As String Implements IComboCheckedList.Description
            Get
                Return _description
            End Get
        End Property


        Private _active As Boolean
        Public ReadOnly Property Active() As Boolean Implements IComboCheckedList.Active
            Get
                Return _active
            End Get
        End Property

#End Region

#Region " Constructor "

        Private Sub New()
            ' Prevent direct creation
        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' This is Friend, so only code in this assembly, such as SupplierLookupInfoList, builds
        ''' entries. The reader must already be positioned on a row.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As SupplierLookupInfo

            Return DataPortal.FetchChild(Of SupplierLookupInfo)(dr)

        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Copies the supplier's Name column into Description. The four column names must match the
        ''' select list built in SupplierLookupInfoList.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            With edr
                Me._Id = .GetInteger("SupplierId")
                Me._code = .GetString("Code")
                Me._description = .GetString("Name")
                Me._active = .GetBoolean("IsActive")
            End With

        End Sub

#End Region

    End Class

End Namespace
