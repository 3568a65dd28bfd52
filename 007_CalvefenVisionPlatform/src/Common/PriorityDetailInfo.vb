' Exposes one priority row from [cm].[Priority] as a read-only CSLA object, fetched either by
' numeric id or by code. GetObject(code) resolves the code to an id with a scalar query. It then
' goes through the same data portal fetch as GetObject(id), which fills the managed properties
' from the matching row and sets IsValid. The flag properties are loaded once at fetch time.
' CaseFileCategories is loaded lazily on first access by a separate query and then cached in the
' field manager.
Imports System
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Collections.Generic
Imports System.Linq

Namespace Common

    <Serializable()>
    Public NotInheritable Class PriorityDetailInfo
        Inherits CalvefenReadOnlyBase(Of PriorityDetailInfo)


#Region " Business Methods "

        ''' <summary>
        ''' Each registered PropertyInfo backs a read-only managed property, set only through
        ''' LoadProperty in DataPortal_Fetch. An object whose row was not found keeps the type
        ''' defaults (0, Nothing, False).
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id As Integer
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

        Private Shared ReadOnly _JobActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.JobActive)
        Public ReadOnly Property JobActive As Boolean
            Get
                Return GetProperty(Of Boolean)(_JobActiveProperty)
            End Get
        End Property

        Private Shared ReadOnly _CaseFileActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CaseFileActive)
        Public ReadOnly Property CaseFileActive As Boolean
            Get
                Return GetProperty(Of Boolean)(_CaseFileActiveProperty)
            End Get
        End Property

        Private Shared ReadOnly _ActivityActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ActivityActive)
        Public ReadOnly Property ActivityActive As Boolean
            Get
                Return GetProperty(Of Boolean)(_ActivityActiveProperty)
            End Get
        End Property

        Private Shared ReadOnly _ServiceActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ServiceActive)
        Public ReadOnly Property ServiceActive As Boolean
            Get
                Return GetProperty(Of Boolean)(_ServiceActiveProperty)
            End Get
        End Property

        Private Shared ReadOnly _ManufacturingActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ManufacturingActive)
        Public ReadOnly Property ManufacturingActive As Boolean
            Get
                Return GetProperty(Of Boolean)(_ManufacturingActiveProperty)
            End Get
        End Property

        ''' <summary>
        ''' A plain field rather than a managed property. It becomes True only when DataPortal_Fetch
        ''' reads a row, so callers can tell a missing priority (for example an unknown code
        ''' resolved to id 0) from a real one.
        ''' </summary>
        Private _isValid As Boolean = False
        Public ReadOnly Property IsValid As Boolean
            Get
                Return _isValid
            End Get
        End Property

        ''' <summary>
        ''' DataPortal_Fetch does not read this list. FieldExists is False until the getter first
        ''' loads it, and later calls return the cached list without querying again.
        ''' </summary>
        Private Shared ReadOnly _CaseFileCategoriesProperty As PropertyInfo(Of List(Of Integer)) = RegisterProperty(Of List(Of Integer))(Function(c) c.CaseFileCategories)
        Public ReadOnly Property CaseFileCategories As List(Of Integer)
            Get
                If FieldManager.FieldExists(_CaseFileCategoriesProperty) = False Then
                    ' The query unions the explicit category links for this priority with every
                    ' case file category that has no explicit link at all, the latter only when
                    ' the priority has CaseFileActive = 1. It concatenates the distinct ids with
                    ' FOR XML PATH, and STUFF removes the leading comma. For example, ids 3, 7 and
                    ' 12 give ',3,7,12', then '3,7,12', which is split and converted to {3, 7,
                    ' 12}. If the scalar result is Nothing, ?. skips the split and Nothing is
                    ' loaded.
                    LoadProperty(_CaseFileCategoriesProperty, ScalarCommand.Execute(Of String)(String.Format("SELECT STUFF((SELECT DISTINCT ',' + CONVERT(NVARCHAR(10), CasefileCategoryId) FROM (SELECT CasefileCategoryId, PriorityId FROM [crm].[CasefileCategoryPriority] CCP
                                                                  UNION ALL
                                                                  SELECT CasefileCategoryId, PriorityId
                                                                  FROM [cm].[Priority] P
																		                              CROSS APPLY [crm].[CasefileCategory] CFC
                                                                  WHERE P.CaseFileActive = 1 AND 
                                                                  CasefileCategoryId NOT IN (SELECT CasefileCategoryId FROM [crm].[CasefileCategoryPriority])) TBL WHERE PriorityId = {0} FOR XML PATH('')),1,1,'')", Id))?.Split(Convert.ToChar(",")).ToList().ConvertAll(Function(obj) Convert.ToInt32(obj)).ToList())

                    ' Replaces a Nothing result with an empty list, so callers of the getter
                    ' always receive a list they can enumerate.
                    If ReadProperty(_CaseFileCategoriesProperty) Is Nothing Then
                        LoadProperty(_CaseFileCategoriesProperty, New List(Of Integer))
                    End If
                End If

                Return GetProperty(_CaseFileCategoriesProperty)
            End Get
        End Property

#End Region

#Region " Constructor "

        Private Sub New()
            ' require use of factory methods
        End Sub

#End Region

#Region " Data Access "

        Public Shared Function GetObject(Id As Integer) As PriorityDetailInfo
            ' Wraps the id in SingleCriteria so the data portal routes the call to the
            ' DataPortal_Fetch below.
            Return DataPortal.Fetch(Of PriorityDetailInfo)(New SingleCriteria(Of PriorityDetailInfo, Integer)(Id))
        End Function

        Public Shared Function GetObject(code As String) As PriorityDetailInfo
            ' Looks up PriorityId by exact code, passing the code as a parameter. When no row
            ' matches, the nullable result is empty and GetValueOrDefault turns it into 0. The
            ' fetch then runs for id 0 and returns whatever row has that id, or an object with
            ' IsValid False.
            Return GetObject(ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @Code",
                                                    "PriorityId",
                                                    "[cm].[Priority]",
                                                    "Code"),
                                                "@Code",
                                                code).GetValueOrDefault(0))
        End Function

        Private Sub DataPortal_Fetch(Criteria As SingleCriteria(Of PriorityDetailInfo, Integer))
            Using context = Calvefen.Vision.Platform.Core.Data.ConnectionManager.GetCompanyManager(Calvefen.Vision.Platform.Core.Data.ConnectionManager.ConnectionType.Platform)

                Using command = context.Connection.CreateCommand()

                    command.CommandType = CommandType.Text
                    ' The table and column names are fixed literals inserted by String.Format;
                    ' only the id travels, as the @PriorityCodeId parameter.
                    command.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @PriorityCodeId",
                                                        "[cm].[Priority]",
                                                        "PriorityId")
                    command.Parameters.AddWithValue("@PriorityCodeId", Criteria.Value)

                    Using ExtendedSafeDataReader As New Calvefen.Vision.Platform.Core.Data.ExtendedSafeDataReader(command.ExecuteReader)

                        With ExtendedSafeDataReader

                            ' At most one row is read. If none matches, nothing is loaded and
                            ' IsValid stays False. Id is taken from the row's PriorityId column,
                            ' not from the criteria value.
                            If .Read Then
                                _isValid = True
                                LoadProperty(_IdProperty, .GetInteger("PriorityId"))
                                LoadProperty(_CodeProperty, .GetString("Code"))
                                LoadProperty(_DescriptionProperty, .GetString("Description"))
                                LoadProperty(_JobActiveProperty, .GetBoolean("JobActive"))
                                LoadProperty(_CaseFileActiveProperty, .GetBoolean("CaseFileActive"))
                                LoadProperty(_ActivityActiveProperty, .GetBoolean("ActivityActive"))
                                LoadProperty(_ServiceActiveProperty, .GetBoolean("ServiceActive"))
                                LoadProperty(_ManufacturingActiveProperty, .GetBoolean("ManufacturingActive"))
                            End If

                        End With

                    End Using

                End Using

            End Using

        End Sub

#End Region

    End Class

End Namespace
