' Loads one territory's code, description and active flag as a read-only object, found either by
' numeric Id or by Code. The Code overload first resolves the code to a TerritoryId with a scalar
' query. Both paths then go through the data portal to DataPortal_Fetch, which selects the row by
' Id on a platform connection. IsValid records whether a row was found, because a missing row
' leaves the properties at their defaults instead of raising an error.
Option Strict On
Option Explicit On
Imports Csla
Imports System.Data
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Debtors

    <Serializable()> _
    Public Class TerritoryDetailInfo
        Inherits CalvefenReadOnlyBase(Of TerritoryDetailInfo)

#Region "Properties"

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

        ''' <summary>
        ''' A plain field rather than a registered property; it starts False and is set only when
        ''' DataPortal_Fetch reads a row, so callers check it to tell a found territory from an
        ''' empty object.
        ''' </summary>
        Private _isValid As Boolean = False 'Validation flag
        Public ReadOnly Property IsValid() As Boolean
            Get
                Return _isValid
            End Get
        End Property

        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
        Public ReadOnly Property Active() As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
        End Property

#End Region

#Region "Factory Methods"

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Friend, so only code in this assembly can fetch by Id; Shadows hides any same-named
        ''' GetObject on the base class.
        ''' </summary>
        Friend Shared Shadows Function GetObject(ByVal Id As Integer) As TerritoryDetailInfo
            Return DataPortal.Fetch(Of TerritoryDetailInfo)(New SingleCriteria(Of TerritoryDetailInfo, Integer)(Id))
        End Function

        Public Shared Shadows Function GetObject(ByVal code As String) As TerritoryDetailInfo
            ' The code is bound as the @Code parameter, and only fixed table and column names are
            ' formatted into the SQL. An unknown code returns Nothing, which GetValueOrDefault
            ' turns into 0, so the Id fetch runs with 0 and IsValid stays False when no territory
            ' row has that Id.
            Return TerritoryDetailInfo.GetObject(ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}
                                                  WHERE {2} = @Code", _
                                                  "TerritoryId", _
                                                  "[dr].[Territory]", _
                                                  "Code"), _
                                                  "@Code", _
                                                  code).GetValueOrDefault())
        End Function

#End Region

#Region "Data Access"
        Private Sub DataPortal_Fetch(ByVal Criteria As SingleCriteria(Of TerritoryDetailInfo, Integer))
            Using cm As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    ' SELECT * is read by column name below, so the columns TerritoryId, Code,
                    ' Description and IsActive must exist on the table.
                    cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @TerritoryId", "[dr].[Territory]", "TerritoryId")
                    cmd.Parameters.AddWithValue("@TerritoryId", Criteria.Value)
                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        With edr
                            ' Only the first matching row is read; if none matches, _isValid stays
                            ' False and every property keeps its default value.
                            If .Read Then
                                _isValid = True '// needed
                                LoadProperty(_IdProperty, .GetInteger("TerritoryId"))
                                LoadProperty(_CodeProperty, .GetString("Code"))
                                LoadProperty(_DescriptionProperty, .GetString("Description"))
                                LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                            End If
                        End With
                    End Using
                End Using
            End Using
        End Sub

#End Region


    End Class

End Namespace
