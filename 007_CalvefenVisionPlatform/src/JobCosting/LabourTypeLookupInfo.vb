Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core
Imports Csla

Namespace JobCosting

    ''' <summary>
    ''' A labour type for lookups; ExternalId is set on types that come from an external system.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class LabourTypeLookupInfo
        Inherits CalvefenReadOnlyBase(Of LabourTypeLookupInfo)
        Implements ILookupInfo

        Public Overrides ReadOnly Property Id() As Integer Implements ILookupInfo.Id
            Get
                Return _Id
            End Get
        End Property
        Dim _Id As Integer

        Public ReadOnly Property Code As String Implements ILookupInfo.Code
            Get
                Return _Code
            End Get
        End Property
        Dim _Code As String

        Public ReadOnly Property Description As String Implements ILookupInfo.Description
            Get
                Return _Description
            End Get
        End Property
        Dim _Description As String

        Public ReadOnly Property Active As Boolean
            Get
                Return _Active
            End Get
        End Property
        Dim _Active As Boolean

        Public ReadOnly Property ExternalId As String
            Get
                Return _ExternalId
            End Get
        End Property
        Dim _ExternalId As String

        Private Sub New()
            'Private Constructor to force use of Factory Methods
        End Sub

        Friend Shared Function GetObject(dr As ExtendedSafeDataReader) As LabourTypeLookupInfo
            Return DataPortal.FetchChild(Of LabourTypeLookupInfo)(dr)
        End Function

        Private Sub Child_Fetch(dr As ExtendedSafeDataReader)
            With dr
                _Id = .GetInteger("LabourTypeId")
                _Code = .GetString("Code")
                _Description = .GetString("Description")
                _Active = .GetBoolean("IsActive")
                _ExternalId = .GetString("ExternalId")
            End With
        End Sub

    End Class

    <Serializable()>
    Public Class LabourTypeLookupInfoList
        Inherits CalvefenReadOnlyListBase(Of LabourTypeLookupInfoList, LabourTypeLookupInfo)

        Private Sub New()
            'Required by CSLA
        End Sub

        Private Sub DataPortal_Fetch()
            IsReadOnly = False
            RaiseListChangedEvents = False
            Using ctx = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using command = ctx.Connection.CreateCommand()
                    command.CommandType = CommandType.Text
                    command.CommandText = "SELECT LabourTypeId, Code, Description, IsActive, ExternalId FROM [jc].[LabourType]"
                    Using dr As New ExtendedSafeDataReader(command.ExecuteReader)
                        While dr.Read
                            Add(LabourTypeLookupInfo.GetObject(dr))
                        End While
                    End Using
                End Using
            End Using
            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

    End Class

End Namespace
