' Holds one sales process lookup entry, with its id, code, description and active flag, exposed
' through both lookup interfaces. Instances come only from GetObject. It hands the data reader to
' the child data portal, whose Child_Fetch copies the current row's columns into the private
' fields. Nothing in the class changes the fields afterwards.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports System.Data
Imports System.Data.SqlClient

Namespace ContactManagement

<Serializable()> _
Public NotInheritable Class SalesProcessLookupInfo
    Inherits Core.CalvefenReadOnlyBase(Of SalesProcessLookupInfo)
    Implements ILookupInfo, Core.IWebLookupInfo

#Region "Properties"

    Private _Id As Integer
    Public Overrides ReadOnly Property Id() As Integer Implements ILookupInfo.Id, Core.IWebLookupInfo.Id
        Get
            Return Me._Id
        End Get
    End Property

    Private _Code As String
    Public ReadOnly Property Code() As String Implements ILookupInfo.Code, Core.IWebLookupInfo.Code
        Get
            Return Me._Code
        End Get
    End Property

    Private _Description As String
    Public ReadOnly Property Description() As String Implements ILookupInfo.Description, Core.IWebLookupInfo.Description
        Get
            Return Me._Description
        End Get
    End Property

    Private _Active As Boolean
    Public ReadOnly Property Active() As Boolean Implements Core.IWebLookupInfo.Active
        Get
            Return Me._Active
        End Get
    End Property

#End Region

#Region "Constructors"

    Private Sub New()
        'require use of factory methods
    End Sub

#End Region

#Region "Data access"

    ''' <summary>
    ''' Object factory method.
    ''' </summary>
    Friend Shared Function GetObject(ByVal dr As Data.ExtendedSafeDataReader) As SalesProcessLookupInfo
        ' The reader must already be positioned on a row, because Child_Fetch reads the current
        ' row without calling Read itself.
        Return DataPortal.FetchChild(Of SalesProcessLookupInfo)(New Object() {dr})
    End Function

    ''' <summary>
    ''' Loads a new instance with data.
    ''' </summary>
    Private Sub Child_Fetch(ByVal edr As Data.ExtendedSafeDataReader)

        ' Id is taken from the SalesProcessId column and Active from IsActive, so the list query's
        ' result set must contain those names along with Code and Description.
        Me._Id = edr.GetInteger("SalesProcessId")
        Me._Code = edr.GetString("Code")
        Me._Description = edr.GetString("Description")
        Me._Active = edr.GetBoolean("IsActive")

    End Sub

#End Region

End Class

End Namespace
