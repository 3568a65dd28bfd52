Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Cache

Namespace Common

    ''' <summary>
    ''' Minimal tax code row for pickers through ILookupInfo and IWebLookupInfo. It reads the
    ''' current row of a reader positioned by TaxCodeLookupInfoList.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class TaxCodeLookupInfo
        Inherits CalvefenReadOnlyBase(Of TaxCodeLookupInfo)
        Implements ILookupInfo
        Implements IWebLookupInfo

#Region " Properties "

        Private _Id As Integer
        ''' <summary>
        ''' One property serves both interfaces' Id and overrides the base class Id, so either kind
        ''' of picker gets the same key.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer Implements ILookupInfo.Id, IWebLookupInfo.Id
            Get
                Return _Id
            End Get
        End Property

        Private _Code As String
        Public ReadOnly Property Code() As String Implements ILookupInfo.Code, IWebLookupInfo.Code
            Get
                Return _Code
            End Get
        End Property

        Private _Description As String
        Public ReadOnly Property Description() As String Implements ILookupInfo.Description, IWebLookupInfo.Description
            Get
                Return _Description
            End Get
        End Property

        Private _Active As Boolean
        ''' <summary>
        ''' Only IWebLookupInfo exposes the active flag; consumers typed as ILookupInfo cannot see
        ''' it.
        ''' </summary>
        Public ReadOnly Property Active() As Boolean Implements IWebLookupInfo.Active
            Get
                Return _Active
            End Get
        End Property

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Friend, so only code in this assembly can build items; nothing here calls Read, so the
        ''' reader must already be on a row.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As TaxCodeLookupInfo
            ' CSLA's data portal creates the instance through the private constructor, then calls
            ' DataPortal_Fetch with this reader as its criteria.
            Return DataPortal.Fetch(Of TaxCodeLookupInfo)(dr)
        End Function

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Private so that instances come only through GetObject.
        ''' </summary>
        Private Sub New()
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Columns are read by name, so the query behind the reader must return TaxCodeId, Code,
        ''' Description and IsActive. No setters exist, so the values are fixed once read here.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal dr As ExtendedSafeDataReader)

            With dr
                _Id = .GetInteger("TaxCodeId")
                _Code = .GetString("Code")
                _Description = .GetString("Description")
                ' Inactive codes are still loaded, and Active is carried so callers can tell them
                ' apart.
                _Active = .GetBoolean("IsActive")
            End With
        End Sub

#End Region

    End Class

End Namespace
