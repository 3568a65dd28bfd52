' Holds one depreciation method as a read-only object, fetched by its numeric key or by its code.
' The code lookup finds the key with a scalar query and then goes through the same data portal
' fetch as the key lookup. That fetch fills the registered properties from one table row and marks
' the object valid only when a row was read. Line details are not read by the fetch; they are
' loaded from their own list the first time Lines is read, using the Id loaded here.
Namespace FixedAssets

<Serializable()> _
Public NotInheritable Class DepreciationMethodDetailInfo
    Inherits Core.CalvefenReadOnlyBase(Of DepreciationMethodDetailInfo)

#Region " Business Methods "

    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    Public ReadOnly Property Code() As String
        Get
            Return GetProperty(_CodeProperty)
        End Get
    End Property

    Public ReadOnly Property Description() As String
        Get
            Return GetProperty(_DescriptionProperty)
        End Get
    End Property

    Public ReadOnly Property Active() As Boolean
        Get
            Return GetProperty(_ActiveProperty)
        End Get
    End Property

    Public ReadOnly Property CalculationExpression() As String
        Get
            Return GetProperty(_CalculationExpressionProperty)
        End Get
    End Property

    Public ReadOnly Property System() As Boolean
        Get
            Return GetProperty(_SystemProperty)
        End Get
    End Property

    Public ReadOnly Property TotalUnits() As Integer
        Get
            Return GetProperty(_TotalUnitsProperty)
        End Get
    End Property

    Public ReadOnly Property PeriodFrequency() As Core.Enumerations.DepreciationFrequency
        Get
            Return GetProperty(_PeriodFrequencyProperty)
        End Get
    End Property

    Public ReadOnly Property Lines() As DepreciationMethodLineDetailInfoList
        Get
            ' The first read finds no field for _LinesProperty and loads the list for this Id.
            ' Later reads return that cached list without another query.
            If FieldManager.FieldExists(_LinesProperty) = False Then
                LoadProperty(_LinesProperty, DepreciationMethodLineDetailInfoList.GetList(Id))
            End If
            Return GetProperty(_LinesProperty)
        End Get
    End Property
#End Region
    Public ReadOnly Property DepreciationMethodType() As Core.Enumerations.DepreciationMethodType
        Get
            ' Each listed code maps to one fixed method type. Any other code counts as
            ' user-defined: with Code 'XYZ' and System False the result is Custom, while the same
            ' code on a system method raises an error.
            Select Case Code
                Case "SL"
                    Return Core.Enumerations.DepreciationMethodType.StraightLine
                Case "DB"
                    Return Core.Enumerations.DepreciationMethodType.DecliningBalance
                Case "DDB"
                    Return Core.Enumerations.DepreciationMethodType.DoubleDecliningBalance
                Case "IWO"
                    Return Core.Enumerations.DepreciationMethodType.ImmediateWriteOff
                Case "UOP"
                    Return Core.Enumerations.DepreciationMethodType.UnitsOfProduction
                Case "SYD"
                    Return Core.Enumerations.DepreciationMethodType.SumOfYearDigits
                Case "MD"
                    Return Core.Enumerations.DepreciationMethodType.ManualDepreciation
                Case "ND"
                    Return Core.Enumerations.DepreciationMethodType.NoDepreciation
                Case Else
                    If System = False Then
                        Return Core.Enumerations.DepreciationMethodType.Custom
                    Else
                        Throw New InvalidOperationException(String.Format("Depreciation method '{0}' unknown.", Code))
                    End If
            End Select
        End Get
    End Property

#Region " Shared Methods "

    ''' <summary>
    ''' The data portal routes the SingleCriteria to DataPortal_Fetch below. If no row matches, an
    ''' object still comes back, with IsValid False and default property values.
    ''' </summary>
    Public Shared Function GetObject(ByVal Id As Integer) As DepreciationMethodDetailInfo
        Return Csla.DataPortal.Fetch(Of DepreciationMethodDetailInfo)(New Csla.SingleCriteria(Of DepreciationMethodDetailInfo, Integer)(Id))
    End Function

    Public Shared Function GetObject(ByVal code As String) As DepreciationMethodDetailInfo
        Dim methodId As Integer

        ' Table and column names are fixed constants formatted into the text, while the code
        ' itself is passed as a parameter.
        Dim commandText As String = String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @Code", _
                                                        "DepreciationMethodId", _
                                                        _tableName, _
                                                        "Code")

        ' A code with no matching row yields no value, which GetValueOrDefault turns into 0, so
        ' the next fetch looks up Id 0 and the result's IsValid should be checked.
        methodId = Core.Data.ScalarCommand.Execute(Of Nullable(Of Integer))(commandText, "@Code", code).GetValueOrDefault(0)

        Return GetObject(methodId)
    End Function

#End Region

#Region " Data Access "

    Private Sub DataPortal_Fetch(ByVal criteria As Csla.SingleCriteria(Of DepreciationMethodDetailInfo, Integer))
        Using cm = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
            Using cmd = cm.Connection.CreateCommand
                cmd.CommandType = CommandType.Text
                cmd.CommandText = String.Format("SELECT * 
                              FROM {0} 
                              WHERE {1} = @Id", _tableName, "DepreciationMethodId")
                cmd.Parameters.AddWithValue("@Id", criteria.Value)

                Using sdr As New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                    With sdr
                        ' At most one row is read; when the key matches nothing, no property is
                        ' loaded and _isValid stays False.
                        If .Read Then
                            _isValid = True
                            LoadProperty(_IdProperty, .GetInteger("DepreciationMethodId"))
                            LoadProperty(_CodeProperty, .GetString("Code"))
                            LoadProperty(_DescriptionProperty, .GetString("Description"))
                            LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                            LoadProperty(_SystemProperty, .GetBoolean("IsSystem"))
                            LoadProperty(_TotalUnitsProperty, .GetInteger("TotalUnits"))
                            ' The frequency is stored as an integer key and is converted to the
                            ' DepreciationFrequency enumeration as it is loaded.
                            LoadPropertyConvert(Of Core.Enumerations.DepreciationFrequency, Integer)(_PeriodFrequencyProperty, .GetInteger("DepreciationFrequencyId"))
                        End If
                    End With
                End Using
            End Using
        End Using
    End Sub

#End Region

#Region " Guard Property Values "

    ''' <summary>
    ''' True only after DataPortal_Fetch has read a row, so it tells a found method from an empty
    ''' object returned for an unknown Id or code.
    ''' </summary>
    Public ReadOnly Property IsValid() As Boolean
        Get
            Return _isValid
        End Get
    End Property

    Private _isValid As Boolean = False

#End Region

    ''' <summary>
    ''' The private constructor leaves creation to the data portal, reached through the GetObject
    ''' functions.
    ''' </summary>
    Private Sub New()
    End Sub

#Region " Properties and Methods "
    ''' <summary>
    ''' Shared by the code lookup and the fetch, so both queries read the same table.
    ''' </summary>
    Private Const _tableName As String = "[fa].[DepreciationMethod]"

    ''' <summary>
    ''' Each registration ties a PropertyInfo to its property through the lambda; the getters above
    ''' and the LoadProperty calls in the fetch read and write values through these keys.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As Csla.PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Private Shared ReadOnly _CodeProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
    Private Shared ReadOnly _DescriptionProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
    Private Shared ReadOnly _ActiveProperty As Csla.PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
    Private Shared ReadOnly _CalculationExpressionProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CalculationExpression)
    Private Shared ReadOnly _SystemProperty As Csla.PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.System)
    Private Shared ReadOnly _TotalUnitsProperty As Csla.PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TotalUnits)
    Private Shared ReadOnly _PeriodFrequencyProperty As Csla.PropertyInfo(Of Core.Enumerations.DepreciationFrequency) = RegisterProperty(Of Core.Enumerations.DepreciationFrequency)(Function(c) c.PeriodFrequency)
    Private Shared ReadOnly _LinesProperty As Csla.PropertyInfo(Of DepreciationMethodLineDetailInfoList) = RegisterProperty(Of DepreciationMethodLineDetailInfoList)(Function(c) c.Lines)


#End Region

End Class

End Namespace
