' Read-only item describing one customer, for use by checked-list combo controls. It exposes the
' id, code, name and active flag through IComboCheckedList. Each instance is filled from the
' current row of an ExtendedSafeDataReader by CSLA's child data portal. It never changes after
' that fetch.
Imports System.Text
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions

Namespace Reporting.Debtors

    <Serializable()> _
    Public NotInheritable Class CustomerLookupInfo
        Inherits CalvefenReadOnlyBase(Of CustomerLookupInfo)
        Implements IComboCheckedList

#Region " Business Properties "

        Private _Id As Integer

        Public Overrides ReadOnly Property Id() As Integer Implements IComboCheckedList.Id
            Get
                Return _Id
            End Get
        End Property

        Private _name As String

        Public ReadOnly Property Description() As String Implements IComboCheckedList.Description
            Get
                Return _name
            End Get
        End Property

        Private _code As String

        Public ReadOnly Property Code() As String Implements IComboCheckedList.Code
            Get
                Return _code
            End Get
        End Property

        Private _active As Boolean

        Public ReadOnly Property Active() As Boolean Implements IComboCheckedList.Active
            Get
                Return _active
            End Get
        End Property

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Private, so instances can only be created through GetObject and the data portal.
        ''' </summary>
        Private Sub New()
            ' prevent direct creation
        End Sub

        ''' <summary>
        ''' Friend, so only code in this assembly can request items. DataPortal.FetchChild creates
        ''' the object and calls Child_Fetch with the reader, so the reader must already be
        ''' positioned on a row.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As CustomerLookupInfo
            Return DataPortal.FetchChild(Of CustomerLookupInfo)(dr)
        End Function

#End Region

#Region " Base overrides "

        ''' <summary>
        ''' Called by the data portal. Reads the current row by column name. Description is backed
        ''' by the Name column and Id by the CustomerId column.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            With edr
                Me._Id = .GetInteger("CustomerId")
                Me._code = .GetString("Code")
                Me._name = .GetString("Name")
                Me._active = .GetBoolean("IsActive")
            End With
        End Sub

#End Region

    End Class

End Namespace
