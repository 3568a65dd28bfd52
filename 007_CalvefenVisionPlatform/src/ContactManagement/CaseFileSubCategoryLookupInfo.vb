' Holds one case file sub-category as an immutable lookup item, built from a single data reader
' row by the CSLA child fetch. The list class calls GetObject for each row it reads. Child_Fetch
' copies the id, code, description, active flag and comma-joined category ids into private fields,
' which read-only properties expose.
Imports Csla
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Cache

Namespace ContactManagement
    <Serializable()> Public NotInheritable Class CaseFileSubCategoryLookupInfo
        Inherits Core.CalvefenReadOnlyBase(Of CaseFileSubCategoryLookupInfo)
        Implements ILookupInfo

#Region " Properties "
        Private _Id As Integer
        Private _Code As String
        Private _Description As String
        Private _Active As Boolean
        ''' <summary>
        ''' Holds one text entry per linked case file category id and is filled by splitting a
        ''' column in Child_Fetch.
        ''' </summary>
        Private _CaseFiles As String()

        Public Overrides ReadOnly Property Id As Integer Implements ILookupInfo.Id
            Get
                Return _Id
            End Get
        End Property

        Public ReadOnly Property Code As String Implements ILookupInfo.Code
            Get
                Return _Code
            End Get
        End Property

        Public ReadOnly Property Description As String Implements ILookupInfo.Description
            Get
                Return _Description
            End Get
        End Property

        Public ReadOnly Property Active As Boolean
            Get
                Return _Active
            End Get
        End Property

        Public ReadOnly Property CaseFiles As String()
            Get
                Return _CaseFiles
            End Get
        End Property

#End Region

#Region " Constructors "
        Private Sub New()
        End Sub
#End Region

#Region " Factory"

        ''' <summary>
        ''' Runs Child_Fetch on the reader's current row, so the caller must already have advanced
        ''' it with Read.
        ''' </summary>
        Friend Shared Function GetObject(edr As ExtendedSafeDataReader) As CaseFileSubCategoryLookupInfo
            Return DataPortal.FetchChild(Of CaseFileSubCategoryLookupInfo)(edr)
        End Function
#End Region

#Region " Data Access "

        Private Sub Child_Fetch(edr As ExtendedSafeDataReader)
            _Id = edr.GetInteger("CaseFileSubCategoryId")
            _Code = edr.GetString("Code")
            _Description = edr.GetString("Description")
            _Active = edr.GetBoolean("IsActive")
            ' The column holds comma-joined ids, so "3,7" becomes {"3", "7"}. A sub-category with
            ' no links comes through as "-2" and gives a one-element array.
            _CaseFiles = edr.GetString("CaseFileCategories").Split(","c)
        End Sub
#End Region

    End Class

End Namespace
