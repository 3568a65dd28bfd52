' Read-only lookups of a single sales category or sales process by its numeric id. GetObject sends
' the id through the CSLA data portal to DataPortal_Fetch, which runs a parameterized SELECT
' against the matching [crm] table and loads the managed properties from the first row. IsValid
' tells callers whether a row was found, because an unknown id raises no error and leaves the
' properties unloaded. SalesProcessDetailInfo also loads its stage list lazily, the first time
' SalesStages is read.
Imports System.ComponentModel
Imports System.Linq
Imports System.Reflection
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Cache
Imports Calvefen.Vision.Platform.Common.Enquiry

Namespace ContactManagement
    ''' <summary>
    ''' Snapshot of one [crm].[SalesCategory] row; the values do not change after DataPortal_Fetch.
    ''' </summary>
    <Serializable()>
    Public Class SalesCategoryDetailInfo
        Inherits CalvefenReadOnlyBase(Of SalesCategoryDetailInfo)

        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property
        Public ReadOnly Property Code As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
        End Property
        Public ReadOnly Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property
        Public ReadOnly Property Active As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
        End Property
        ''' <summary>
        ''' False unless DataPortal_Fetch found a row. Check it before relying on Id, Code,
        ''' Description or Active, which are never loaded when no row matched.
        ''' </summary>
        Public ReadOnly Property IsValid As Boolean
            Get
                Return _isValid
            End Get
        End Property

        ''' <summary>
        ''' A plain field rather than a registered property, and set only inside DataPortal_Fetch.
        ''' </summary>
        Private _isValid As Boolean = False


        Private Sub New()
            ' Simple initializer
        End Sub

        ''' <summary>
        ''' Friend, so only code in this assembly can fetch the snapshot.
        ''' </summary>
        Friend Shared Function GetObject(ByVal Id As Integer) As SalesCategoryDetailInfo

            Return DataPortal.Fetch(Of SalesCategoryDetailInfo)(New SingleCriteria(Of SalesCategoryDetailInfo, Integer)(Id))

        End Function

        Private Overloads Sub DataPortal_Fetch(ByVal Criteria As SingleCriteria(Of SalesCategoryDetailInfo, Integer))

            Using CN = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using CMD = CN.Connection.CreateCommand

                    CMD.CommandType = CommandType.Text
                    ' The table and key column are fixed literals formatted into the text, and
                    ' only the id travels as a parameter.
                    CMD.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @SalesCategoryId", "[crm].[SalesCategory]", "SalesCategoryId")
                    CMD.Parameters.AddWithValue("@SalesCategoryId", Criteria.Value)

                    Using EDR = New ExtendedSafeDataReader(CMD.ExecuteReader)
                        With EDR

                            ' Only the first matching row is read, and when nothing matches no
                            ' property is loaded and _isValid stays False.
                            If .Read Then
                                _isValid = True
                                LoadProperty(_IdProperty, .GetInteger("SalesCategoryId"))
                                LoadProperty(_CodeProperty, .GetString("Code"))
                                LoadProperty(_DescriptionProperty, .GetString("Description"))
                                LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                            End If

                        End With
                    End Using
                End Using
            End Using

        End Sub

#Region "fields"
        ''' <summary>
        ''' These registered fields back the properties through GetProperty and LoadProperty, and
        ''' each lambda names the property it belongs to.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
#End Region

    End Class

    <Serializable()>
    Public Class SalesProcessDetailInfo
        Inherits CalvefenReadOnlyBase(Of SalesProcessDetailInfo)


        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property
        Public ReadOnly Property Code As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
        End Property
        Public ReadOnly Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property
        Public ReadOnly Property Active As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
        End Property
        Public ReadOnly Property IsValid As Boolean
            Get
                Return _isValid
            End Get
        End Property

        ''' <summary>
        ''' Provides access to the child <see cref="SalesStageDetailInfoList"/> object.
        ''' </summary>
        ''' <value>The <see cref="SalesStageDetailInfoList"/> object.</value>
        Public ReadOnly Property SalesStages() As SalesStageDetailInfoList
            Get
                ' Loads the stage list on first access and keeps it in the field manager, so later
                ' reads return the same list without fetching again. It uses Id, so when IsValid
                ' is False it fetches for Id 0.
                If Not FieldManager.FieldExists(_SalesStagesDetailProperty) Then
                    LoadProperty(_SalesStagesDetailProperty, SalesStageDetailInfoList.GetList(Id))
                End If
                Return GetProperty(_SalesStagesDetailProperty)
            End Get
        End Property


        Private _isValid As Boolean = False


        Private Sub New()
            ' Simple initializer
        End Sub

        Friend Shared Function GetObject(ByVal Id As Integer) As SalesProcessDetailInfo

            Return DataPortal.Fetch(Of SalesProcessDetailInfo)(New SingleCriteria(Of SalesProcessDetailInfo, Integer)(Id))

        End Function

        Private Overloads Sub DataPortal_Fetch(ByVal Criteria As SingleCriteria(Of SalesProcessDetailInfo, Integer))
            Using CN = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using CMD = CN.Connection.CreateCommand

                    CMD.CommandType = CommandType.Text
                    ' Same query shape as the category lookup, but against [crm].[SalesProcess];
                    ' the stage list is not loaded here but when SalesStages is first read.
                    CMD.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @SalesProcessId", "[crm].[SalesProcess]", "SalesProcessId")
                    CMD.Parameters.AddWithValue("@SalesProcessId", Criteria.Value)

                    Using EDR = New ExtendedSafeDataReader(CMD.ExecuteReader)
                        With EDR

                            If .Read Then
                                _isValid = True
                                LoadProperty(_IdProperty, .GetInteger("SalesProcessId"))
                                LoadProperty(_CodeProperty, .GetString("Code"))
                                LoadProperty(_DescriptionProperty, .GetString("Description"))
                                LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                            End If

                        End With
                    End Using
                End Using
            End Using
        End Sub

#Region "fields"
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)

        ''' <summary>
        ''' Has no value until SalesStages is first read, which is the case FieldExists tests for.
        ''' </summary>
        Private Shared ReadOnly _SalesStagesDetailProperty As PropertyInfo(Of SalesStageDetailInfoList) = RegisterProperty(Of SalesStageDetailInfoList)(Function(c) c.SalesStages)
#End Region

    End Class
End Namespace
