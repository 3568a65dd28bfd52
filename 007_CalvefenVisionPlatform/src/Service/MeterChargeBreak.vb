' A child business object that holds one quantity break of a meter's volume pricing: a start
' quantity, a unit charge and a variance, each rounded to four decimal places when set. It lives
' inside a MeterChargeBreakList. Its position in that list gives its one-based SortOrder, and the
' list's RootParent Meter decides whether the fields can be edited and whether the uniqueness and
' ordering rules apply. Those rules compare the break with the meter's other ChargeBreaks, and a
' check in the update state re-runs the quantity rules on every sibling. Saving goes through the
' CSLA child data portal: rows are read from a data reader, written by a merge stored procedure
' that returns the id, and removed by a delete procedure.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations.Service

Namespace Service

#Region " MeterChargeBreak "

    ''' <summary>
    ''' Represents a quantity range available for volume based pricing
    ''' algorithms.
    ''' </summary>
    <Serializable()> _
    Partial Public NotInheritable Class MeterChargeBreak
        Inherits CalvefenGeneralBusinessBase(Of MeterChargeBreak)
        Implements ICloneAsNew

#Region " Business Methods "

#Region " Properties "

        ''' <summary>
        ''' Gets the unique identifier of the charge break line.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

        ''' <summary>
        ''' Get or set the quantity range start point.
        ''' </summary>
        <Validation.PositiveRange()>
        Public Property Quantity As Decimal
            Get
                Return GetProperty(_QuantityProperty)
            End Get
            Set(value As Decimal)
                ' The value is rounded to four places away from zero before it is stored, so
                ' 2.00005 is kept as 2.0001 and -2.00005 as -2.0001. The uniqueness and ordering
                ' rules then compare these rounded values.
                SetProperty(_QuantityProperty, Math.Round(value, 4, MidpointRounding.AwayFromZero))
            End Set
        End Property
        Private Shared ReadOnly _QuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Quantity)

        ''' <summary>
        ''' Get or set the charge to use if the quantity is the start
        ''' of the range.
        ''' </summary>
        <Validation.PositiveRange()>
        Public Property Charge As Decimal
            Get
                Return GetProperty(_ChargeProperty)
            End Get
            Set(value As Decimal)
                SetProperty(_ChargeProperty, Math.Round(value, 4, MidpointRounding.AwayFromZero))
            End Set
        End Property
        Private Shared ReadOnly _ChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Charge)

        ''' <summary>
        ''' Gets or sets the variance. This is the difference between the 
        ''' quantity which is the start of the range and the maximum quantity 
        ''' which can be manually entered while this line is in effect.
        ''' </summary>
        <Validation.PositiveRange()>
        Public Property Variance As Decimal
            Get
                Return GetProperty(_VarianceProperty)
            End Get
            Set(value As Decimal)
                ' MeterChargeBreakDetailInfoList reads this value back from the same table and
                ' treats the line as applying from Quantity minus Variance.
                SetProperty(_VarianceProperty, Math.Round(value, 4, MidpointRounding.AwayFromZero))
            End Set
        End Property
        Private Shared ReadOnly _VarianceProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Variance)

#End Region

        Public ReadOnly Property SortOrder As Integer
            Get
                If TypeOf Parent Is MeterChargeBreakList Then
                    Return DirectCast(Parent, MeterChargeBreakList).IndexOf(Me) + 1
                Else
                    Return 0
                End If
            End Get
        End Property

        Private ReadOnly Property RootParent As Meter
            Get
                ' The null-conditional returns Nothing when the parent is not a
                ' MeterChargeBreakList. The rules below then pass, and write permission is left to
                ' the base class.
                Return TryCast(Parent, MeterChargeBreakList)?.RootParent
            End Get
        End Property

        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

            ' Every property is read-only while the owning meter is a Service meter or a Periodic
            ' meter. A detached break falls through to the base check.
            If Me.RootParent IsNot Nothing AndAlso (Me.RootParent.Usage = MeterUsage.Service OrElse Me.RootParent.MeterType = MeterType.Periodic) Then
                Return False
            End If

            Return MyBase.CanWriteProperty(propertyName)

        End Function

        ''' <summary>
        ''' Adds the validation business rules.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()

            ' Uniqueness gets priority 1 and ordering gets priority 2, so duplicates are reported
            ' before order problems on the same Quantity.
            Me.ValidationRules.AddRule(AddressOf ValidateQuantityUnique, _QuantityProperty, 1)
            Me.ValidationRules.AddRule(AddressOf ValidateQuantityInOrder, _QuantityProperty, 2)

        End Sub

        Private Shared Function ValidateQuantityUnique(target As MeterChargeBreak, e As Csla.Validation.RuleArgs) As Boolean

            If target.RootParent Is Nothing Then
                Return True
            End If

            If target.RootParent.Usage <> MeterUsage.Service Then
                e.Description = "Quantity break must be unique"
                ' The break excludes itself by reference. Two lines that both hold 10 therefore
                ' each fail, and a single line never conflicts with itself.
                Return Not (target.RootParent.ChargeBreaks.Any(Function(obj) obj.Quantity = target.Quantity AndAlso obj IsNot target))
            Else
                Return True
            End If

        End Function

        Private Shared Function ValidateQuantityInOrder(target As MeterChargeBreak, e As Csla.Validation.RuleArgs) As Boolean

            If target.RootParent Is Nothing Then
                Return True
            End If

            If target.RootParent.Usage <> MeterUsage.Service Then
                If target.RootParent.ChargeBreaks.Any(Function(obj) obj.Quantity > target.Quantity AndAlso obj.SortOrder < target.SortOrder AndAlso obj IsNot target) Then
                    e.Description = "Quantity break must be greater than the previous line"
                    Return False
                End If
                ' The mirror check: with 0, 50, 20, the second line fails because a later line
                ' holds a smaller quantity.
                If target.RootParent.ChargeBreaks.Any(Function(obj) obj.Quantity < target.Quantity AndAlso obj.SortOrder > target.SortOrder AndAlso obj IsNot target) Then
                    e.Description = "Quantity break must be less than the next line"
                    Return False
                End If
            End If
            ' This runs for Service meters too, because it sits outside the Usage test. Each
            ' sibling re-checks its Quantity rules, so a change here can raise or clear errors on
            ' the lines it now does or no longer conflicts with. ToList iterates a new list rather
            ' than ChargeBreaks itself.
            If target.RuleState = Validation.ValidationRuleState.OnUpdate Then
                target.RootParent.ChargeBreaks.ToList.ForEach(Sub(obj)
                                                                  If obj IsNot target Then
                                                                      obj.CheckRules(Validation.ValidationRuleState.OnUpdate, _QuantityProperty)
                                                                  End If
                                                              End Sub)
            End If

            ' Errors are reported only through the early False returns. Reaching this point means
            ' the ordering holds, or the rule does not apply.
            Return True

        End Function

#End Region

#Region " Construction "

        ''' <summary>
        ''' Creates an instance of the <see cref="MeterChargeBreak"/>
        ''' type.
        ''' </summary>
        Private Sub New()

            Me.DisableIEditableObject = True

        End Sub


#End Region

#Region " Data Access "

#Region " Shared "

        ''' <summary>
        ''' Gets an existing <see cref="MeterChargeBreak"/>
        ''' item from the data reader.
        ''' </summary>
        Friend Shared Function GetObject(dr As ExtendedSafeDataReader) As MeterChargeBreak

            Return (DataPortal.FetchChild(Of MeterChargeBreak)(dr))

        End Function

        Friend Shared Function NewObject() As MeterChargeBreak

            Return DataPortal.CreateChild(Of MeterChargeBreak)()

        End Function

#End Region


#Region " Child Data Access "

        ''' <summary>
        ''' Initialises a new <see cref="MeterChargeBreak"/> charge break line.
        ''' </summary>
        Protected Overrides Sub Child_Create()

            ' A new break takes its id from GetNextId before base initialisation. That id is sent
            ' as the InputOutput parameter on the first save and is replaced by the value the
            ' procedure returns.
            LoadProperty(_IdProperty, GetNextId)
            MyBase.Child_Create()

        End Sub

        ''' <summary>
        ''' Fetches an existing <see cref="MeterChargeBreak"/> entry from the database.
        ''' </summary>
        Private Sub Child_Fetch(edr As ExtendedSafeDataReader)

            With edr
                ' The column names must match the rows the caller's reader returns. Rows are
                ' loaded without rounding or rules, unlike values set through the property
                ' setters.
                LoadProperty(_IdProperty, .GetInteger("MeterChargeBreakId"))
                LoadProperty(_QuantityProperty, .GetDecimal("Quantity"))
                LoadProperty(_ChargeProperty, .GetDecimal("Charge"))
                LoadProperty(_VarianceProperty, .GetDecimal("Variance"))
            End With

        End Sub

        ''' <summary>
        ''' Inserts a new <see cref="MeterChargeBreak"/> entry into the database.
        ''' </summary>
        Private Sub Child_Insert(parent As Meter)

            ' Insert and update share one merge procedure. The parent Meter supplies the MeterId
            ' foreign key.
            Me.DoInsertUpdate(parent)

        End Sub

        ''' <summary>
        ''' Updates an existing <see cref="MeterChargeBreak"/> entry in the database.
        ''' </summary>
        Private Sub Child_Update(parent As Meter)

            Me.DoInsertUpdate(parent)

        End Sub

        ''' <summary>
        ''' Deletes an existing <see cref="MeterChargeBreak"/> entry in the database.
        ''' </summary>
        Private Sub Child_DeleteSelf(parent As Meter)

            ' Deletion uses only the break's Id.
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[sv].[deleteMeterChargeBreak]"

                    With cmd
                        .Parameters.AddWithValue("@MeterChargeBreakId", Me.Id)
                        .ExecuteNonQuery()
                    End With

                End Using

            End Using

        End Sub

        ''' <summary>
        ''' Inserts or updates an existing <see cref="MeterChargeBreak"/> entity into the database.
        ''' </summary>
        Private Sub DoInsertUpdate(parent As Meter)

            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[sv].[mergeMeterChargeBreak]"

                    ' InputOutput lets the procedure receive the current id and hand back the
                    ' stored row's id in the same parameter.
                    Dim paramId = New SqlClient.SqlParameter("@MeterChargeBreakId", SqlDbType.Int) With {.Direction = ParameterDirection.InputOutput, .Value = Me.Id}

                    With cmd
                        .Parameters.Add(paramId)
                        .Parameters.AddWithValue("@MeterId", parent.Id)
                        .Parameters.AddWithValue("@SortOrder", Me.SortOrder)
                        .Parameters.AddWithValue("@Quantity", Me.Quantity)
                        .Parameters.AddWithValue("@Charge", Me.Charge)
                        .Parameters.AddWithValue("@Variance", Me.Variance)


                        .ExecuteNonQuery()

                        ' The id is reloaded from the output parameter, so after an insert the
                        ' object holds the database key instead of the value from GetNextId.
                        LoadProperty(_IdProperty, Convert.ToInt32(paramId.Value))
                    End With

                End Using

            End Using

        End Sub

#End Region

#End Region

#Region " ICloneAsNew "

        Private Sub CloneAsNew() Implements ICloneAsNew.CloneAsNew

            ' The object is marked new and given a fresh id. Its next save then goes to the merge
            ' procedure as a new line instead of updating the row it was copied from.
            MarkNew()
            LoadProperty(_IdProperty, GetNextId)

        End Sub

#End Region

    End Class

#End Region

End Namespace
