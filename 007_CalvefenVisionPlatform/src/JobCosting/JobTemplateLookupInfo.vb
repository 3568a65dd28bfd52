' Supplies job templates in the lookup shape used by ILookupInfo and IWebLookupInfo consumers.
' JobTemplateLookupInfoList always selects every row of [jc].[JobTemplate] with no date filter. It
' turns each reader row into a JobTemplateLookupInfo through GetObject, DataPortal.FetchChild and
' Child_Fetch. Id, Code and Description serve both interfaces. The IsActive column surfaces only
' as Active, which belongs to IWebLookupInfo alone.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla
Imports System.Text

Namespace JobCosting

#Region "JobTemplateLookupInfo"

    <Serializable()>
    Public NotInheritable Class JobTemplateLookupInfo
        Inherits CalvefenReadOnlyBase(Of JobTemplateLookupInfo)
        Implements _
        ILookupInfo,
        IWebLookupInfo

#Region "Business Properties & Methods"


        Private _Id As Int32
        ''' <summary>
        ''' A single property implements Id for both interfaces, so each lookup consumer sees the
        ''' same key value.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Int32 Implements ILookupInfo.Id, IWebLookupInfo.Id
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

        Private _description As String
        Public ReadOnly Property Description() As String Implements ILookupInfo.Description, IWebLookupInfo.Description
            Get
                Return _description
            End Get
        End Property

        Private _isActive As Boolean
        ''' <summary>
        ''' The property is named Active, but its value is read from the IsActive column.
        ''' </summary>
        Public ReadOnly Property Active() As Boolean Implements IWebLookupInfo.Active
            Get
                Return _isActive
            End Get
        End Property

#End Region

#Region "Business Methods"

        Private Sub New()
        End Sub

#End Region

#Region "Factory Methods"

        ''' <summary>
        ''' Callers must pass a reader already advanced to a row. The list's Read loop does this.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As JobTemplateLookupInfo
            Return DataPortal.FetchChild(Of JobTemplateLookupInfo)(dr)
        End Function

#End Region

#Region "Data Access"

        ''' <summary>
        ''' These column names must stay in step with the SELECT in JobTemplateLookupInfoList.
        ''' </summary>
        Private Overloads Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)
            With dr
                _Id = .GetInteger("JobTemplateId")
                _code = .GetString("Code")
                _description = .GetString("Description")
                _isActive = .GetBoolean("IsActive")
            End With
        End Sub

#End Region

    End Class

#End Region

#Region "JobTemplateLookupInfoList"

    <Serializable()>
    Public NotInheritable Class JobTemplateLookupInfoList
        Inherits CalvefenReadOnlyListBase(Of JobTemplateLookupInfoList, JobTemplateLookupInfo)

#Region "Constructor"
        Private Sub New()
        End Sub

#End Region

#Region "Data Access"

        ''' <summary>
        ''' Inactive templates are fetched too. Callers that need only active entries must check
        ''' Active themselves.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch()
            ' Add is accepted only while the list is unlocked, and muting events avoids one
            ' notification per row.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT {0},{1},{2},{3} FROM {4}", "JobTemplateId", "Code", "Description", "IsActive", "[jc].[JobTemplate]")
                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While dr.Read
                            Me.Add(JobTemplateLookupInfo.GetObject(dr))
                        End While
                    End Using
                End Using
            End Using

            ' The list is relocked after the reader and connection are released, so the caller
            ' gets a read-only result.
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

#End Region

End Namespace
