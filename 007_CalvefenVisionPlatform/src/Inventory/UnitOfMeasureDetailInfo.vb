' Loads one unit of measure as a read-only object, found by id or by code, together with its
' computed base quantity and the ids of the units it is based on. Fetching by code first looks up
' the id with a scalar query and then follows the id path. DataPortal_Fetch reuses one command for
' two queries. The first reads the unit row, with two database functions evaluated for it. The
' second is a stored procedure whose rows fill the base unit list behind HasBase and HasBaseOf.
' IsValid reports whether the unit row was found; the object is returned either way.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Inventory

    <Serializable()>
    Public Class UnitOfMeasureDetailInfo
        Inherits CalvefenReadOnlyBase(Of UnitOfMeasureDetailInfo)

#Region " Business Properties "

        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(Of Integer)(IdProperty)
            End Get
        End Property
        Private Shared ReadOnly IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c As UnitOfMeasureDetailInfo) c.Id)

        Public ReadOnly Property Code() As String
            Get
                Return GetProperty(Of String)(CodeProperty)
            End Get
        End Property
        Private Shared ReadOnly CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As UnitOfMeasureDetailInfo) c.Code)

        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(Of String)(DescriptionProperty)
            End Get
        End Property
        Private Shared ReadOnly DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c As UnitOfMeasureDetailInfo) c.Description)

        Public ReadOnly Property Active() As Boolean
            Get
                Return GetProperty(Of Boolean)(ActiveProperty)
            End Get
        End Property
        Private Shared ReadOnly ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c As UnitOfMeasureDetailInfo) c.Active)

        ''' <summary>
        ''' The database computes this value with a function at fetch time; it is not a column of
        ''' the unit row. It is 1 when no row was found, from the constructor default.
        ''' </summary>
        Public ReadOnly Property BaseQuantity() As Decimal
            Get
                Return GetProperty(Of Decimal)(BaseQuantityProperty)
            End Get
        End Property
        Private Shared ReadOnly BaseQuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c As UnitOfMeasureDetailInfo) c.BaseQuantity)

        Public ReadOnly Property BaseQuantityUnitOfMeasureId() As Integer
            Get
                Return GetProperty(Of Integer)(BaseQuantityUnitOfMeasureIdProperty)
            End Get
        End Property
        Private Shared ReadOnly BaseQuantityUnitOfMeasureIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c As UnitOfMeasureDetailInfo) c.BaseQuantityUnitOfMeasureId)

        Public ReadOnly Property NumberOfUnits() As Decimal
            Get
                Return GetProperty(Of Decimal)(NumberOfUnitsProperty)
            End Get
        End Property
        Private Shared ReadOnly NumberOfUnitsProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c As UnitOfMeasureDetailInfo) c.NumberOfUnits)

#End Region

#Region " Functional Properties "

        ''' <summary>
        ''' _isValid and _baseUnitsOfMeasure are plain fields rather than registered properties, and
        ''' only DataPortal_Fetch sets them.
        ''' </summary>
        Dim _isValid As Boolean = False
        ''' <summary>
        ''' This is False when no unit row matched the id, e.g. for an unknown code that resolves to
        ''' 0. The other properties then hold their defaults.
        ''' </summary>
        Public ReadOnly Property IsValid As Boolean
            Get
                Return _isValid
            End Get
        End Property

        Dim _baseUnitsOfMeasure As New List(Of Integer)
        ''' <summary>
        ''' Returns True if the id appears among the rows that getBaseUnitOfMeasureIds returned for
        ''' this unit. Duplicates in that list make no difference to the result.
        ''' </summary>
        Public Function HasBaseOf(UnitOfMeasureId As Integer) As Boolean

            Return _baseUnitsOfMeasure.Any(Function(obj) obj = UnitOfMeasureId)

        End Function

        ''' <summary>
        ''' Returns False when the stored procedure returned no rows.
        ''' </summary>
        Public Function HasBase() As Boolean

            Return _baseUnitsOfMeasure.Any

        End Function

#End Region

#Region " Constructor "

        ''' <summary>
        ''' Load defaults for object
        ''' </summary>
        Private Sub New()
            ' This default makes a unit that was not found report a base quantity of 1 rather than
            ' 0.
            LoadProperty(BaseQuantityProperty, 1D)
        End Sub

#End Region

#Region " Data Access & Factory Methods "

        Public Shared Function GetObject(ByVal Id As Integer) As UnitOfMeasureDetailInfo
            Return DataPortal.Fetch(Of UnitOfMeasureDetailInfo)(New SingleCriteria(Of UnitOfMeasureDetailInfo, Integer)(Id))
        End Function

        Public Shared Function GetObject(ByVal code As String) As UnitOfMeasureDetailInfo

            ' An unknown code returns no value, which GetValueOrDefault turns into 0, so the
            ' object is then fetched with id 0. The code is bound as @Code, and only fixed names
            ' are formatted into the SQL.
            Return GetObject(ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @Code", "UnitOfMeasureId", "[ic].[UnitOfMeasure]", "Code"), "@Code", code).GetValueOrDefault(0))

        End Function

#Region " Data Access "

        ''' <summary>
        ''' Fetch 
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal Criteria As Csla.SingleCriteria(Of UnitOfMeasureDetailInfo, Integer))

            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd = ctx.Connection.CreateCommand

                    cmd.CommandType = CommandType.Text
                    ' Both functions receive the same id as the row filter, so BaseQuantity and
                    ' BaseQuantityUnitOfMeasureId are computed for the unit being fetched and read
                    ' as columns of that row.
                    cmd.CommandText = String.Format("SELECT 
                                    *, 
                                    {0}(@UnitOfMeasureId) AS BaseQuantity,
                                    {1}(@UnitOfMeasureId) AS BaseQuantityUnitOfMeasureId
                              FROM 
                                    {2} 
                              WHERE 
                                    {3} = @UnitOfMeasureId",
                                    "[ic].[getProductUnitOfMeasureBaseUnitCount]",
                                    "[ic].[getProductUnitOfMeasureBaseUnitId]",
                                    "[ic].[UnitOfMeasure]",
                                    "UnitOfMeasureId")

                    cmd.Parameters.AddWithValue("@UnitOfMeasureId", Criteria.Value)

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)

                        'Fetch the item
                        With dr

                            ' Only the first row is read, since the filter is on the unit's id
                            ' column.
                            If .Read Then

                                _isValid = True

                                LoadProperty(IdProperty, .GetInteger("UnitOfMeasureId"))
                                LoadProperty(CodeProperty, .GetString("Code"))
                                LoadProperty(DescriptionProperty, .GetString("Description"))
                                LoadProperty(NumberOfUnitsProperty, .GetDecimal("NumberOfUnits"))
                                LoadProperty(ActiveProperty, .GetBoolean("IsActive"))

                                'the base quantity is calculated.
                                LoadProperty(BaseQuantityProperty, .GetDecimal("BaseQuantity"))
                                LoadProperty(BaseQuantityUnitOfMeasureIdProperty, .GetInteger("BaseQuantityUnitOfMeasureId"))

                            End If

                        End With

                    End Using

                    ' The first reader is disposed by its Using block before the command runs
                    ' again. The parameters are cleared because the same name is added again
                    ' below. This query runs even when no unit row was found.
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[ic].[getBaseUnitOfMeasureIds]"

                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@UnitOfMeasureId", Criteria.Value)

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)

                        While dr.Read
                            ' Ids are appended to the list. Each fetch starts from a new object,
                            ' so the list holds only this unit's base ids.
                            _baseUnitsOfMeasure.Add(dr.GetInteger("UnitOfMeasureId"))
                        End While

                    End Using

                End Using

            End Using

        End Sub

#End Region

#End Region

    End Class

End Namespace
