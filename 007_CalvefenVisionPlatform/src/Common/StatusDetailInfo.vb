' Loads one status row from the platform database's [cm].[Status] table by its id and exposes it
' as a read-only object. GetObject passes a single integer criterion to the data portal, which
' calls DataPortal_Fetch to read at most one row into the registered properties. The case file
' category list is not part of that fetch. It is queried separately the first time
' CaseFileCategories is read, then kept in the field manager. IsValid tells callers whether the
' fetch found a row at all.
#Region " Imports "

Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations

#End Region

Namespace Common

    ''' <summary>
    ''' Values live in registered managed properties, so each getter reads from the field manager
    ''' rather than from a private field; only the validity flag is a plain field.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class StatusDetailInfo : Inherits CalvefenReadOnlyBase(Of StatusDetailInfo)

#Region " Business Properties & Methods "

#Region " Properties "

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        Public ReadOnly Property Code() As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _OpenStatusProperty As PropertyInfo(Of OpenStatus) = RegisterProperty(Of OpenStatus)(Function(c) c.OpenStatus)
        Public ReadOnly Property OpenStatus() As OpenStatus
            Get
                Return GetProperty(_OpenStatusProperty)
            End Get
        End Property

        Private Shared ReadOnly _JobActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.JobActive)
        Public ReadOnly Property JobActive() As Boolean
            Get
                Return GetProperty(_JobActiveProperty)
            End Get
        End Property

        Private Shared ReadOnly _CaseFileActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CaseFileActive)
        Public ReadOnly Property CaseFileActive() As Boolean
            Get
                Return GetProperty(_CaseFileActiveProperty)
            End Get
        End Property

        Private Shared ReadOnly _ActivityActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ActivityActive)
        Public ReadOnly Property ActivityActive() As Boolean
            Get
                Return GetProperty(_ActivityActiveProperty)
            End Get
        End Property

        Private Shared ReadOnly _ServiceActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ServiceActive)
        Public ReadOnly Property ServiceActive() As Boolean
            Get
                Return GetProperty(_ServiceActiveProperty)
            End Get
        End Property

        ''' <summary>
        ''' Stays False unless DataPortal_Fetch finds a matching row, so an unknown id yields an
        ''' object whose other properties hold their unloaded defaults.
        ''' </summary>
        Public ReadOnly Property IsValid() As Boolean
            Get
                Return Me._isValid
            End Get
        End Property

        Private Shared ReadOnly _CaseFileCategoriesProperty As PropertyInfo(Of List(Of Integer)) = RegisterProperty(Of List(Of Integer))(Function(c) c.CaseFileCategories)
        Public ReadOnly Property CaseFileCategories As List(Of Integer)
            Get
                ' The field is absent until the first read, so the query below runs once per
                ' object and later reads return the cached list. It runs after the fetch and uses
                ' Me.Id, which is 0 when IsValid is False.
                If Not FieldManager.FieldExists(_CaseFileCategoriesProperty) Then
                    ' The query unions explicit category-status pairs from CasefileCategoryStatus
                    ' with, for every status whose CaseFileActive = 1, each category that has no
                    ' rows in that table at all. FOR XML PATH joins this status's ids as ",a,b"
                    ' and STUFF drops the leading comma. E.g. explicit pairs (2, 5) and (9, 5)
                    ' plus an unlisted category 4 give "2,4,9" (order not fixed) for a
                    ' case-file-active status 5, which becomes {2, 4, 9}. With no rows the result
                    ' is NULL.
                    LoadProperty(_CaseFileCategoriesProperty, ScalarCommand.Execute(Of String)(String.Format("SELECT STUFF((SELECT DISTINCT ',' + CONVERT(NVARCHAR(10), CasefileCategoryId) FROM (SELECT CasefileCategoryId, StatusId FROM [crm].[CasefileCategoryStatus] CCS
                                                                  UNION ALL
                                                                  SELECT CasefileCategoryId, StatusId
                                                                  FROM [cm].[status] S
																		                              CROSS APPLY [crm].[CasefileCategory] CFC
                                                                  WHERE S.CaseFileActive = 1 AND 
                                                                  CasefileCategoryId NOT IN (SELECT CasefileCategoryId FROM [crm].[CasefileCategoryStatus])) TBL WHERE StatusId = {0} FOR XML PATH('')),1,1,'')", Me.Id))?.Split(Convert.ToChar(",")).ToList.ConvertAll(Of Integer)(Function(obj) Convert.ToInt32(obj)).ToList())
                    ' A Nothing scalar makes the whole null-conditional chain yield Nothing, so an
                    ' empty list is stored instead; callers always get a list and the query is not
                    ' repeated because the field now exists.
                    If ReadProperty(_CaseFileCategoriesProperty) Is Nothing Then LoadProperty(_CaseFileCategoriesProperty, New List(Of Integer))
                End If
                Return GetProperty(_CaseFileCategoriesProperty)
            End Get
        End Property

#End Region

#End Region

#Region " Private Fields "

        ''' <summary>
        ''' Private so instances come only from GetObject through the data portal.
        ''' </summary>
        Private Sub New()
            _isValid = False
        End Sub
        Private _isValid As Boolean
#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Returns an object even when no row matches the id; check IsValid before trusting its
        ''' values.
        ''' </summary>
        Public Shared Function GetObject(ByVal Id As Integer) As StatusDetailInfo
            Return DataPortal.Fetch(Of StatusDetailInfo)(New SingleCriteria(Of StatusDetailInfo, Integer)(Id))
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Only the first row is read; with no row every property stays unloaded and IsValid
        ''' remains False.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of StatusDetailInfo, Integer))

            Using CMgr As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = CMgr.Connection.CreateCommand

                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @StatusId", "[cm].[Status]", "StatusId")
                    cmd.Parameters.AddWithValue("@StatusId", criteria.Value)
                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        With edr
                            If .Read Then
                                _isValid = True
                                LoadProperty(_IdProperty, .GetInteger("StatusId"))
                                LoadProperty(_CodeProperty, .GetString("Code"))
                                LoadProperty(_DescriptionProperty, .GetString("Description"))
                                LoadProperty(_OpenStatusProperty, .GetEnum(Of OpenStatus)("OpenStatusId"))
                                LoadProperty(_JobActiveProperty, .GetBoolean("JobActive"))
                                LoadProperty(_CaseFileActiveProperty, .GetBoolean("CaseFileActive"))
                                LoadProperty(_ActivityActiveProperty, .GetBoolean("ActivityActive"))
                                LoadProperty(_ServiceActiveProperty, .GetBoolean("ServiceActive"))
                            End If
                        End With
                    End Using

                End Using
            End Using

        End Sub

#End Region

    End Class

End Namespace
