' Holds one read-only trading term (id, description, term type) for pick lists through
' IComboCheckedList. It is built only by GetObject, which goes through CSLA's child data portal to
' Child_Fetch. Child_Fetch reads the current row of the caller's reader.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Reporting
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports System.Data.SqlClient

Namespace Core

    <System.Serializable> _
    Public Class TradingTermLookupInfo
        Inherits CalvefenReadOnlyBase(Of TradingTermLookupInfo)
        Implements IComboCheckedList

        Private _Id As Integer
        Private _Description As String
        Private _TradingTermType As TradingTermType

        Public Overrides ReadOnly Property Id() As Integer Implements IComboCheckedList.Id
            Get
                Return _Id
            End Get
        End Property

        ''' <summary>
        ''' One property serves both the Description and the Code members of the interface, so both
        ''' return the same text.
        ''' </summary>
        Public ReadOnly Property Description() As String Implements IComboCheckedList.Description, IComboCheckedList.Code
            Get
                Return _Description
            End Get
        End Property

        Public ReadOnly Property TradingTermType() As TradingTermType
            Get
                Return _TradingTermType
            End Get
        End Property

        ''' <summary>
        ''' Every trading term reports itself active; no activity column is read.
        ''' </summary>
        Public ReadOnly Property Active() As Boolean Implements IComboCheckedList.Active
            Get
                Return True
            End Get
        End Property

        Private Sub New()
            ' Prevent direct creation
        End Sub

        ''' <summary>
        ''' Friend factory used by TradingTermLookupInfoList for each row it reads.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As TradingTermLookupInfo

            Return DataPortal.FetchChild(Of TradingTermLookupInfo)(edr)

        End Function

        Private Sub Child_Fetch(ByVal edr As Data.ExtendedSafeDataReader)

            _Id = edr.GetInteger("TradingTermId")
            _Description = edr.GetString("Description")
            ' The stored integer is cast straight to the TradingTermType enum. An id with no
            ' matching member still converts and yields an unnamed enum value.
            _TradingTermType = CType(edr.GetInteger("TradingTermTypeId"), TradingTermType)

        End Sub


    End Class

End Namespace
