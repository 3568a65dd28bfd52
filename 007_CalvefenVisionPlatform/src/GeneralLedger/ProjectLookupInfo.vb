Imports System.Text
Imports Csla
Imports Calvefen.Vision.Platform.Core.Cache
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core
Imports System.Data.SqlClient


Namespace GeneralLedger

    ''' <summary>
    ''' Read-only lookup row for one project that serves both lookup interfaces. Instances can only
    ''' be built through GetObject, from a reader that is already positioned on a row.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class ProjectLookupInfo
        Inherits CalvefenReadOnlyBase(Of ProjectLookupInfo)
        Implements ILookupInfo
        Implements IWebLookupInfo

#Region " Business Methods "

        Private _Id As Integer
        Public Overrides ReadOnly Property Id() As Integer Implements ILookupInfo.Id, IWebLookupInfo.Id
            Get
                Return _Id
            End Get
        End Property

        Private _code As String
        Public ReadOnly Property Code() As String Implements ILookupInfo.Code, IWebLookupInfo.Code
            Get
                Return _code
            End Get
        End Property

        Private _name As String
        ''' <summary>
        ''' The Name column backs the Description member of both interfaces, so lookup consumers see
        ''' the project's name as its description.
        ''' </summary>
        Public ReadOnly Property Name() As String Implements ILookupInfo.Description, IWebLookupInfo.Description
            Get
                Return _name
            End Get
        End Property

        Private _isActive As Boolean
        Public ReadOnly Property Active() As Boolean Implements IWebLookupInfo.Active
            Get
                Return _isActive
            End Get
        End Property


#End Region

#Region " Factory Methods "

        Private Sub New()

        End Sub

        ''' <summary>
        ''' The owning list calls this once per row inside its read loop. The reader must already be
        ''' advanced by Read, because FetchChild hands it straight on to Child_Fetch.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As ProjectLookupInfo

            Return DataPortal.FetchChild(Of ProjectLookupInfo)(dr)

        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Reads the columns ProjectId, Code, Name and IsActive by name, so every query that feeds
        ''' this object must select those four columns.
        ''' </summary>
        Private Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)

            With dr

                _Id = .GetInteger("ProjectId")
                _code = .GetString("Code")
                _name = .GetString("Name")
                _isActive = .GetBoolean("IsActive")

            End With

        End Sub

#End Region

    End Class

End Namespace
