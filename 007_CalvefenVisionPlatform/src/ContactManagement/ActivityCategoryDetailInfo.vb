' Read-only view of one activity category, with the same code, description and four activity flags
' as the editable ActivityCategory but no setters or save path. The shared GetObject by code
' resolves the key with a scalar query and passes it to GetObject by id, which asks the data
' portal to run Child_Fetch. Child_Fetch reads the row with a parameterised text query. A missing
' row does not throw: the object comes back with default values and IsValid False, so callers
' should check IsValid before relying on the data.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Validation
Imports Csla

Namespace ContactManagement

    ''' <summary>
    ''' Read-only object whose properties are set only by LoadProperty calls inside Child_Fetch.
    ''' </summary>
    <Serializable()> _
    Public Class ActivityCategoryDetailInfo
        Inherits CalvefenReadOnlyBase(Of ActivityCategoryDetailInfo)

#Region " Properties "

#Region "Id"
        ''' <summary>
        ''' Id field backer for Id
        ''' </summary>
        Private Shared ReadOnly _IdProperty As Csla.PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c As ActivityCategoryDetailInfo) c.Id)

        ''' <summary>
        ''' Gets the Id
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property
#End Region

#Region "Code"
        ''' <summary>
        ''' Code field backer
        ''' </summary>
        Private Shared ReadOnly _CodeProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As ActivityCategoryDetailInfo) c.Code)

        ''' <summary>
        ''' Gets the code
        ''' </summary>
        Public ReadOnly Property Code() As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
        End Property
#End Region

#Region "Description"
        ''' <summary>
        ''' Field backer for description
        ''' </summary>
        Private Shared ReadOnly _DescriptionProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As ActivityCategoryDetailInfo) c.Description)

        ''' <summary>
        ''' Gets the description of the Activity Category
        ''' </summary>
        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property
#End Region
#Region "RemarkActive"
        ''' <summary>
        ''' RemarkActive field backer.
        ''' </summary>
        Private Shared ReadOnly _RemarkActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c As ActivityCategoryDetailInfo) c.RemarkActive)

        ''' <summary>
        ''' Gets RemarkActive.
        ''' </summary>
        Public ReadOnly Property RemarkActive As Boolean
            Get
                Return GetProperty(_RemarkActiveProperty)
            End Get
        End Property
#End Region
#Region "EmailActive"
        ''' <summary>
        ''' EmailActive field backer.
        ''' </summary>
        Private Shared ReadOnly _EmailActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c As ActivityCategoryDetailInfo) c.EmailActive)

        ''' <summary>
        ''' Gets EmailActive.
        ''' </summary>
        Public ReadOnly Property EmailActive As Boolean
            Get
                Return GetProperty(_EmailActiveProperty)
            End Get
        End Property
#End Region
#Region "TaskActive"
        ''' <summary>
        ''' TaskActive field backer.
        ''' </summary>
        Private Shared ReadOnly _TaskActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c As ActivityCategoryDetailInfo) c.TaskActive)

        ''' <summary>
        ''' Gets TaskActive.
        ''' </summary>
        Public ReadOnly Property TaskActive As Boolean
            Get
                Return GetProperty(_TaskActiveProperty)
            End Get
        End Property
#End Region
#Region "PhoneCallActive"
        ''' <summary>
        ''' PhoneCallActive field backer.
        ''' </summary>
        Private Shared ReadOnly _PhoneCallActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c As ActivityCategoryDetailInfo) c.PhoneCallActive)

        ''' <summary>
        ''' Gets PhoneCallActive.
        ''' </summary>
        Public ReadOnly Property PhoneCallActive As Boolean
            Get
                Return GetProperty(_PhoneCallActiveProperty)
            End Get
        End Property
#End Region

#Region "IsValid"
        ''' <summary>
        ''' Gets whether the object was found in the data source.
        ''' </summary>
        Public ReadOnly Property IsValid As Boolean
            Get
                ' Tells whether Child_Fetch found a row; when it is False the other properties
                ' hold their defaults, for example Id 0 and every flag False.
                Return _isValid
            End Get
        End Property
#End Region

#End Region

#Region " Fields "
        ''' <summary>
        ''' Starts False and is set True only after a successful read; nothing resets it.
        ''' </summary>
        Private _isValid As Boolean = False
#End Region

#Region " Constructors "

        ''' <summary>
        ''' Prevent direct creation
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub New()
            'nothing
        End Sub

#End Region

#Region " Public Methods "

        ''' <summary>
        ''' Friend visibility keeps lookups by id inside this assembly; FetchChild runs Child_Fetch
        ''' with the id as its argument.
        ''' </summary>
        Friend Shared Function GetObject(id As Integer) As ActivityCategoryDetailInfo
            Return DataPortal.FetchChild(Of ActivityCategoryDetailInfo)(id)
        End Function

        ''' <summary>
        ''' Public lookup by code; an unknown code still returns an object instead of throwing,
        ''' unlike ActivityCategory.GetObject.
        ''' </summary>
        Public Shared Function GetObject(code As String) As ActivityCategoryDetailInfo
            ' A code with no matching row gives no value, which GetValueOrDefault turns into 0;
            ' the fetch then looks up key 0, and if no row has that key the result has IsValid
            ' False.
            Dim id As Integer = ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}" & vbCrLf & _
                                                                                        "                                                    WHERE {2} = @Code", _
                                                                                        "ActivityCategoryId", "[crm].[ActivityCategory]", "Code"),
                                                                    "@Code", code).GetValueOrDefault(0)

            Return GetObject(id)
        End Function

#End Region

#Region " Provider "

        ''' <summary>
        ''' Retrieves an existing object from the data source.
        ''' </summary>
        Private Sub Child_Fetch(Id As Integer)
            ' Uses the same platform connection manager as the editable class, released at the end
            ' of the block.
            Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    ' All columns are selected but only the seven loaded below are read; the key
                    ' goes in as the @Id parameter.
                    cmd.CommandText = String.Format("SELECT * " & vbCrLf &
                                                    "  FROM {0} " & vbCrLf &
                                                    "  WHERE {1} = @Id", _
                                                    "[crm].[ActivityCategory]", "ActivityCategoryId")
                    cmd.Parameters.AddWithValue("@Id", Id)

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        With dr
                            ' Only the first row is read; when none comes back nothing is loaded
                            ' and IsValid stays False.
                            If (.Read) Then
                                _isValid = True
                                ' LoadProperty is needed because these properties have no setters.
                                Me.LoadProperty(_IdProperty, dr.GetInteger("ActivityCategoryId"))
                                Me.LoadProperty(_CodeProperty, dr.GetString("Code"))
                                Me.LoadProperty(_DescriptionProperty, dr.GetString("Description"))
                                Me.LoadProperty(_RemarkActiveProperty, dr.GetBoolean("RemarkActive"))
                                Me.LoadProperty(_EmailActiveProperty, dr.GetBoolean("EmailActive"))
                                Me.LoadProperty(_TaskActiveProperty, dr.GetBoolean("TaskActive"))
                                Me.LoadProperty(_PhoneCallActiveProperty, dr.GetBoolean("PhoneCallActive"))
                            End If
                        End With
                    End Using
                End Using
            End Using
        End Sub

#End Region

    End Class
End Namespace
