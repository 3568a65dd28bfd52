Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla
Imports System.Data.SqlClient

Namespace JobCosting

    ''' <summary>
    ''' Read-only labour type details for one id.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class LabourTypeDetailInfo
        Inherits CalvefenReadOnlyBase(Of LabourTypeDetailInfo)

#Region "Properties"

        ''' <summary>
        ''' Each property is registered once per type through a shared PropertyInfo. Its value is
        ''' read with GetProperty and written only during fetch with LoadProperty, so callers get no
        ''' setters.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' Id overrides a base class member, so the base type sees the value fetched from the
        ''' LabourTypeId column.
        ''' </summary>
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

        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
        Public ReadOnly Property Active() As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
        End Property

        ''' <summary>
        ''' This stays False when no row matches the id. The other properties then keep their
        ''' default values.
        ''' </summary>
        Private _isValid As Boolean = False
        ''' <summary>
        ''' IsValid is backed by a plain field rather than a registered property, and only
        ''' DataPortal_Fetch sets it.
        ''' </summary>
        Public ReadOnly Property IsValid() As Boolean
            Get
                Return _isValid
            End Get
        End Property

        ''' <summary>
        ''' Coefficient is held as Decimal, so the fetched value keeps its exact decimal digits.
        ''' </summary>
        Private Shared ReadOnly _CoefficientProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Coefficient)
        Public ReadOnly Property Coefficient() As Decimal
            Get
                Return GetProperty(_CoefficientProperty)
            End Get
        End Property

        Private Shared ReadOnly _ExternalIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ExternalId)
        Public ReadOnly Property ExternalId() As String
            Get
                Return GetProperty(_ExternalIdProperty)
            End Get
        End Property

#End Region

#Region "DataPortal"

        ''' <summary>
        ''' The private constructor leaves creation to the data portal, which GetObject goes
        ''' through.
        ''' </summary>
        Private Sub New()
        End Sub
        ''' <summary>
        ''' An unknown id does not throw. Check IsValid before using the result.
        ''' </summary>
        Public Shared Function GetObject(Id As Integer) As LabourTypeDetailInfo
            ' The id is wrapped in SingleCriteria so the data portal calls the DataPortal_Fetch
            ' overload taking that criteria type; for example, GetObject(5) fetches the row whose
            ' LabourTypeId is 5.
            Return Csla.DataPortal.Fetch(Of LabourTypeDetailInfo)(New Csla.SingleCriteria(Of LabourTypeDetailInfo, Integer)(Id))
        End Function

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As Csla.SingleCriteria(Of LabourTypeDetailInfo, Integer))
            ' The connection is taken for the Platform connection type, and the nested Using
            ' blocks dispose the reader, command and connection manager in reverse order, even
            ' when a read throws.
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    ' The table and column names are fixed text. Only the id is passed in, as a
                    ' parameter.
                    cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = {2}", "[jc].[LabourType]", "LabourTypeId", "@LabourTypeId")
                    ' AddWithValue infers the parameter's SQL type from the Integer value held by
                    ' the criteria.
                    cmd.Parameters.AddWithValue("@LabourTypeId", criteria.Value)

                    ' Columns are read by name through the wrapping reader, so their position in
                    ' the table does not matter to the loads below.
                    Using dr = New ExtendedSafeDataReader(cmd.ExecuteReader)
                        With dr
                            ' Only the first row is read, and any further rows are ignored.
                            If .Read Then
                                ' Setting the flag inside the Read branch is the only thing that
                                ' tells a matched id apart from an unknown one.
                                _isValid = True

                                ' Id is loaded from the row rather than copied from the criteria;
                                ' the WHERE clause makes the two equal.
                                LoadProperty(_IdProperty, .GetInteger("LabourTypeId"))
                                LoadProperty(_CodeProperty, .GetString("Code"))
                                LoadProperty(_DescriptionProperty, .GetString("Description"))
                                ' The column IsActive maps to Active.
                                LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                                LoadProperty(_CoefficientProperty, .GetDecimal("Coefficient"))
                                LoadProperty(_ExternalIdProperty, .GetString("ExternalId"))
                            End If
                        End With
                    End Using
                End Using
            End Using
        End Sub

#End Region

    End Class

End Namespace
