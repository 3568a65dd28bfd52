' Holds one read-only tax code row (id, code, description, active flag) for pick lists through
' IComboCheckedList, with no editing or saving. Instances are made only through CSLA's child data
' portal. NewObject goes to Child_Create, which builds a placeholder entry. GetObject goes to
' Child_Fetch, which copies the current row of a reader the caller has already positioned. Both
' factories are Friend, so the owning list in the same assembly drives creation.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Reporting
Namespace Core

    <System.Serializable()> _
    Public NotInheritable Class TaxCodeLookupInfo
        Inherits CalvefenReadOnlyBase(Of TaxCodeLookupInfo)
        Implements IComboCheckedList


#Region " Business Properties and Methods "

        Private _Id As Integer
        Private _code As String
        Private _description As String
        Private _active As Boolean

        Public Overrides ReadOnly Property Id() As Integer Implements IComboCheckedList.Id
            Get
                Return _Id
            End Get
        End Property

        Public ReadOnly Property Code() As String Implements IComboCheckedList.Code
            Get
                Return _code
            End Get
        End Property

        Public ReadOnly Property Description() As String Implements IComboCheckedList.Description
            Get
                Return _description
            End Get
        End Property

        Public ReadOnly Property Active() As Boolean Implements IComboCheckedList.Active
            Get
                Return _active
            End Get
        End Property

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Private, so callers must go through the data portal factories instead of New.
        ''' </summary>
        Private Sub New()
            ' Prevent direct creation
        End Sub

        Friend Shared Function NewObject() As TaxCodeLookupInfo


            Return DataPortal.CreateChild(Of TaxCodeLookupInfo)()

        End Function

        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As TaxCodeLookupInfo

            Return DataPortal.FetchChild(Of TaxCodeLookupInfo)(dr)

        End Function

        ''' <summary>
        ''' Fills the placeholder that TaxCodeLookupInfoList inserts ahead of the fetched rows; Id
        ''' -1 and the "(None)" texts are what set this entry apart from loaded rows.
        ''' </summary>
        Private Sub Child_Create()
            _Id = -1
            _code = "(None)"
            _description = "(None)"
            _active = True

        End Sub


        ''' <summary>
        ''' Reads only the reader's current row; the caller must already have called Read and
        ''' advances the reader afterwards. The column names here must match the SELECT list in
        ''' TaxCodeLookupInfoList.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                _Id = .GetInteger("TaxCodeId")
                _code = .GetString("Code")
                _description = .GetString("Description")
                _active = .GetBoolean("IsActive")
            End With

        End Sub

#End Region

    End Class

End Namespace
