' Represents one period of a depreciation method as an editable child object that holds the units
' consumed in that period and the matching percentage of the method's total units. Changing either
' value runs a rule that recomputes the other from the root DepreciationMethod's TotalUnits, which
' is reached through the owning DepreciationMethodLineList. The parent list creates or fetches
' lines through the data portal, and a merge stored procedure saves them and writes back the
' database Id. The period number is not kept on the object; it is derived from the line's position
' in the list.
Imports Csla
Imports Calvefen.Vision.Platform.Extensions

Namespace FixedAssets
    <Serializable()>
    Public NotInheritable Class DepreciationMethodLine
        Inherits Core.CalvefenGeneralBusinessBase(Of DepreciationMethodLine)

#Region " Properties "

        ''' <summary>
        ''' Set from GetNextId when a line is created, then replaced by the value the merge
        ''' procedure returns after each save.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _UnitsInPeriodProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.UnitsInPeriod)
        <Validation.Required,
         Validation.PositiveRange>
        Public Property UnitsInPeriod As Decimal
            Get
                Return GetProperty(_UnitsInPeriodProperty)
            End Get
            Set(ByVal value As Decimal)
                ' Rounds to 8 decimal places, with midpoints away from zero, so 1.123456785
                ' becomes 1.12345679; the percentage rule rounds to the same precision.
                SetProperty(_UnitsInPeriodProperty, Decimal.Round(value, 8, MidpointRounding.AwayFromZero))
            End Set
        End Property

        Private Shared ReadOnly _DepreciationPercentageProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.DepreciationPercentage)
        <Validation.Required,
         Validation.PositiveRange(100D)>
        Public Property DepreciationPercentage As Decimal
            Get
                Return GetProperty(_DepreciationPercentageProperty)
            End Get
            Set(ByVal value As Decimal)
                ' Uses the same 8-place rounding as UnitsInPeriod; a change here then runs
                ' UpdateUnitsPerPeriod, which overwrites UnitsInPeriod.
                SetProperty(_DepreciationPercentageProperty, Decimal.Round(value, 8, MidpointRounding.AwayFromZero))
            End Set
        End Property

        Public ReadOnly Property PeriodNumber As Integer
            Get
                If TypeOf Me.Parent IsNot DepreciationMethodLineList Then
                    Return 0
                Else
                    Return DirectCast(Parent, DepreciationMethodLineList).IndexOf(Me) + 1
                End If
            End Get
        End Property

        Private ReadOnly Property RootParent As DepreciationMethod
            Get
                ' Returns Nothing when the line is detached or when its list has no
                ' DepreciationMethod parent; both recalculation rules then leave the values
                ' unchanged.
                Return If(TypeOf Me.Parent Is DepreciationMethodLineList, TryCast(Parent, DepreciationMethodLineList)?.RootParent, Nothing)
            End Get
        End Property
#End Region

#Region " Business Rules "

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' Each rule is tied to the property whose change should recompute the other one. The
            ' rules write through LoadProperty, which bypasses the setter and its rule checks, so
            ' the two rules do not keep triggering each other.
            ValidationRules.AddRule(Of DepreciationMethodLine)(AddressOf UpdateDepreciationPercentage, _UnitsInPeriodProperty)
            ValidationRules.AddRule(Of DepreciationMethodLine)(AddressOf UpdateUnitsPerPeriod, _DepreciationPercentageProperty)
        End Sub

        Private Shared Function UpdateDepreciationPercentage(target As DepreciationMethodLine, e As Csla.Validation.RuleArgs) As Boolean
            If Not target.RootParent Is Nothing Then
                ' Computes percentage as UnitsInPeriod / TotalUnits * 100, rounded to 8 places;
                ' for example, 250 units out of 1000 total gives 25.
                target.LoadProperty(_DepreciationPercentageProperty, Decimal.Round((target.UnitsInPeriod.SafeDivide(target.RootParent.TotalUnits, 0D) * 100), 8, MidpointRounding.AwayFromZero))
            End If
            ' Always returns True, so the rule never marks the object invalid; it only
            ' recalculates.
            Return True
        End Function

        Private Shared Function UpdateUnitsPerPeriod(target As DepreciationMethodLine, e As Csla.Validation.RuleArgs) As Boolean
            If Not target.RootParent Is Nothing Then
                ' Computes units as DepreciationPercentage * TotalUnits / 100, rounded to 8
                ' places; for example, 12.5 percent of 800 total gives 100.
                target.LoadProperty(_UnitsInPeriodProperty, Decimal.Round((target.DepreciationPercentage * target.RootParent.TotalUnits) / 100D, 8, MidpointRounding.AwayFromZero))
            End If
            Return True
        End Function

#End Region

#Region " Factory Methods "

        Private Sub New()
            ' Turns off IEditableObject handling, so data binding does not begin or cancel edit
            ' levels on individual lines.
            DisableIEditableObject = True
        End Sub

        Friend Shared Function GetObject(ByVal dr As Core.Data.ExtendedSafeDataReader) As DepreciationMethodLine
            Return DataPortal.FetchChild(Of DepreciationMethodLine)(dr)
        End Function

        Friend Shared Function GetObject() As DepreciationMethodLine
            Return DataPortal.CreateChild(Of DepreciationMethodLine)()
        End Function

        Protected Overrides Sub Child_Create()
            ' The Id from GetNextId is what DoInsertUpdate sends as the input value of
            ' @DepreciationMethodLineId before the procedure's output replaces it.
            LoadProperty(_IdProperty, GetNextId())
            MyBase.Child_Create()
        End Sub

#End Region

#Region " Data Access "

        Private Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader)
            With edr
                ' Relies on the SELECT * query in DepreciationMethodLineList.Child_Fetch; the
                ' stored PeriodNumber column is not read, because the position comes from that
                ' query's ORDER BY.
                LoadProperty(_IdProperty, .GetInteger("DepreciationMethodLineId"))
                LoadProperty(_UnitsInPeriodProperty, .GetDecimal("UnitsInPeriod"))
                LoadProperty(_DepreciationPercentageProperty, .GetDecimal("DepreciationPercentage"))
            End With
        End Sub

        ''' <summary>
        ''' Insert and update both call the merge procedure, which receives the current Id and the
        ''' parent method's Id.
        ''' </summary>
        Private Sub Child_Insert(ByVal parentId As Integer)
            DoInsertUpdate(parentId)
        End Sub

        Private Sub Child_Update(ByVal parentId As Integer)
            DoInsertUpdate(parentId)
        End Sub

        Private Sub Child_DeleteSelf(ByVal ParentId As Integer)
            ' Deletion is keyed on the line's Id alone.
            Using ctx = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)

                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[fa].[deleteDepreciationMethodLine]"

                    cmd.Parameters.AddWithValue("@DepreciationMethodLineId", ReadProperty(_IdProperty))

                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        Private Sub DoInsertUpdate(ByVal ParentId As Integer)
            Using ctx = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)

                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[fa].[mergeDepreciationMethodLine]"

                    ' Primary Key
                    Dim pID = New SqlClient.SqlParameter("@DepreciationMethodLineId", SqlDbType.Int) With {
                        .Direction = ParameterDirection.InputOutput,
                        .Value = Id
                    }

                    ' Lets the property reads below run without the usual property checks.
                    Using BypassPropertyChecks
                        With cmd
                            .Parameters.Add(pID)
                            .Parameters.AddWithValue("@DepreciationMethodId", ParentId)
                            .Parameters.AddWithValue("@UnitsInPeriod", UnitsInPeriod)
                            ' Sends the period number derived from the line's list position at the
                            ' moment of saving.
                            .Parameters.AddWithValue("@PeriodNumber", PeriodNumber)
                            .Parameters.AddWithValue("@DepreciationPercentage", DepreciationPercentage)

                            .ExecuteNonQuery()

                            ' Reads back the output Id so that a new line keeps its database key
                            ' for later updates and deletes.
                            LoadProperty(_IdProperty, Convert.ToInt32(pID.Value))
                        End With
                    End Using
                End Using
            End Using
        End Sub

#End Region

    End Class


End Namespace
