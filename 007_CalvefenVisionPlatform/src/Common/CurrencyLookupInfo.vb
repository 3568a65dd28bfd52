' Read-only id, code, description and active flag for one currency, served as a lookup item
' through ILookupInfo and IWebLookupInfo. It is built only from a reader already positioned on a
' row. GetObject hands the reader to the data portal, which calls Child_Fetch to copy four columns
' into private fields. Nothing changes those fields afterwards.
Imports System.Data.SqlClient
Imports System.ComponentModel

Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Security

Imports System
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Common


    <Serializable()> _
    Public NotInheritable Class CurrencyLookupInfo
        Inherits CalvefenReadOnlyBase(Of CurrencyLookupInfo)
        Implements ILookupInfo, IWebLookupInfo

#Region " Business Properties & Methods "

        Private _id As Integer
        Private _code As String
        Private _description As String
        Private _active As Boolean

        Public Overrides ReadOnly Property Id() As Integer Implements ILookupInfo.Id, IWebLookupInfo.Id
            Get
                Return _id
            End Get
        End Property

        Public ReadOnly Property Code() As String Implements ILookupInfo.Code, IWebLookupInfo.Code
            Get
                Return _code
            End Get
        End Property

        Public ReadOnly Property Description() As String Implements ILookupInfo.Description, IWebLookupInfo.Description
            Get
                Return _description
            End Get
        End Property

        ''' <summary>
        ''' Only IWebLookupInfo maps Active; ILookupInfo callers see just Id, Code and Description.
        ''' </summary>
        Public ReadOnly Property Active() As Boolean Implements IWebLookupInfo.Active
            Get
                Return _active
            End Get
        End Property

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Friend, so only code in this assembly, such as CurrencyLookupInfoList, can build items.
        ''' The reader must already be on a row.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As CurrencyLookupInfo

            Return DataPortal.FetchChild(Of CurrencyLookupInfo)(dr)

        End Function

#End Region

#Region " Constructors "

        Private Sub New()

            ' require use of factory methods

        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Reads the current row without advancing it; the caller's loop does the Read. The column
        ''' names must match the SELECT in CurrencyLookupInfoList.
        ''' </summary>
        Private Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)

            With dr
                _id = .GetInteger("CurrencyId")
                _code = .GetString("Code")
                _description = .GetString("Description")
                _active = .GetBoolean("IsActive")
            End With

        End Sub

#End Region


    End Class


End Namespace
