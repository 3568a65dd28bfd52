Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Exception
Imports Csla
Imports Calvefen.Vision.Platform.Core.Constants
Imports Calvefen.Vision.Platform.BusinessLogic
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Text.RegularExpressions
Namespace BusinessActivity.Transaction

  ''' <summary>
  ''' One line of a tax return. It holds the stored Amount, a calculated amount and an optional
  ''' expression whose [Code] placeholders refer to other boxes in the same parent TaxBoxList. Its
  ''' totals are saved when the parent CloseTaxPeriod is updated.
  ''' </summary>
  <Serializable()> _
  Public NotInheritable Class TaxBox
    Inherits CalvefenGeneralBusinessBase(Of TaxBox)
    Implements ITaxBox

#Region "Business Properties"

    ''' <summary>
    ''' Formula text from the Expression column. Its [Code] tokens are replaced with other boxes'
    ''' values before evaluation, and an empty value means the box has no formula.
    ''' </summary>
    Private _Expresion As String
    ''' <summary>
    ''' CalculatedValue stored at the last save. Calculate compares the new calculated amount with
    ''' it to decide whether to overwrite Amount.
    ''' </summary>
    Private _SavedPreviousCalculatedAmount As Decimal
    ''' <summary>
    ''' IsCalculatable column. Combined with IsEditable, it decides AlwaysCalculate.
    ''' </summary>
    Private _Calculate As Boolean

    ''' <summary>
    ''' True for calculatable boxes the user cannot edit. Calculate recomputes Amount for these on
    ''' every pass, while other boxes change only when forced.
    ''' </summary>
    Friend ReadOnly Property AlwaysCalculate As Boolean
      Get
        Return _Calculate AndAlso Not Me._isEditable
      End Get
    End Property

    Private _Id As Integer
    Public Overrides ReadOnly Property Id() As Integer Implements ITaxBox.Id
      Get
        Return _Id
      End Get
    End Property

    Private _Code As String
    Public ReadOnly Property Code() As String Implements ITaxBox.Code
      Get
        Return _Code
      End Get
    End Property

    Private _Description As String
    Public ReadOnly Property Description() As String Implements ITaxBox.Description
      Get
        Return _Description
      End Get
    End Property

    Private _calculationSheet As Boolean
    Public ReadOnly Property CalculationSheet As Boolean
      Get
        Return _calculationSheet
      End Get
    End Property

    Private _calculatedAmount As Decimal
    Public ReadOnly Property CalculatedAmount As Decimal
      Get
        Return _calculatedAmount
      End Get
    End Property

    ''' <summary>
    ''' Also loaded from TransactionAmount but never changed afterwards. CalculateBox uses it when a
    ''' non-editable box refers to itself.
    ''' </summary>
    Private _initialValue As Decimal

    Private _isEditable As Boolean
    Public ReadOnly Property IsEditable As Boolean
      Get
        Return _isEditable
      End Get
    End Property

    Private _showDecimals As Boolean
    Public ReadOnly Property ShowDecimals As Boolean
      Get
        Return _showDecimals
      End Get
    End Property

    Private _isCalculateable As Boolean
    Public ReadOnly Property IsCalculateable As Boolean Implements ITaxBox.IsCalculateable
      Get
        Return _isCalculateable
      End Get
    End Property

    Private _isComparable As Boolean
    Public ReadOnly Property IsComparable As Boolean Implements ITaxBox.IsComparable
      Get
        Return _isComparable
      End Get
    End Property

    Private Shared ReadOnly AmountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Amount)
    ''' <summary>
    ''' Private implementation of ITaxBox.Amount that maps to the public Amount.
    ''' </summary>
    Private ReadOnly Property TaxBoxAmount As Decimal Implements ITaxBox.Amount
      Get
        Return Amount
      End Get
    End Property
    ''' <summary>
    ''' Writable only when IsEditable is True, as enforced by CanWriteProperty.
    ''' </summary>
    Public Property Amount As Decimal
      Get
        Return GetProperty(AmountProperty)
      End Get
      Set(ByVal value As Decimal)
        SetProperty(AmountProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' Zero after the fetch means no saved totals row exists, and Child_Fetch then marks the box
    ''' new.
    ''' </summary>
    Private _taxPeriodId As Integer

    Private ReadOnly Property TaxPeriodId As Integer Implements ITaxBox.TaxPeriodId
      Get
        Return Me._taxPeriodId
      End Get
    End Property

    ''' <summary>
    ''' Collects this box's id plus the ids of every box its expression depends on, then keeps only
    ''' the parent list's transactions with those TaxBoxId values.
    ''' </summary>
    Public Function GetTaxBoxTransactions() As List(Of ITaxPeriodTransactionInfo) Implements ITaxBox.GetTaxBoxTransactions
      Dim transIds = GetTaxBoxIDList(Nothing, Me)

      Return CType(Parent, TaxBoxList).TaxPeriodTransactions.Cast(Of ITaxPeriodTransactionInfo)().Where(Function(obj) transIds.Contains(obj.TaxBoxId)).ToList
    End Function

    ''' <summary>
    ''' Walks expressions depth-first. A referenced box without an expression is added directly, and
    ''' a referenced box with one is recursed into. For example, box A with "[B]+[C]", where B is
    ''' plain and C has "[D]", yields ids for A, B, C and D. The Contains checks keep ids unique and
    ''' skip boxes already listed.
    ''' </summary>
    Private Shared Function GetTaxBoxIDList(ByVal lst As List(Of Integer), ByVal Box As TaxBox) As List(Of Integer)
      If lst Is Nothing Then lst = New List(Of Integer)
      If Not lst.Contains(Box.Id) Then lst.Add(Box.Id)
      If Not String.IsNullOrEmpty(Box._Expresion) Then
        Dim expr As String = Box._Expresion
        For Each tb As TaxBox In CType(Box.Parent, TaxBoxList)

          If expr.Contains(String.Format("[{0}]", tb.Code)) AndAlso Not lst.Contains(tb.Id) Then
            If String.IsNullOrEmpty(tb._Expresion) Then
              lst.Add(tb.Id)
            Else
              GetTaxBoxIDList(lst, tb)
            End If
          End If

        Next
      End If
      Return lst

    End Function


    ''' <summary>
    ''' Marks a box as computed in the current pass, so CalculateBox does not recompute a referenced
    ''' box. Calculate clears it at the start and sets it at the end.
    ''' </summary>
    Private _calculated As Boolean = False
    ''' <summary>
    ''' With Force, a non-calculatable box copies its calculated amount into Amount when that
    ''' differs from the saved value. A calculatable box evaluates its expression, stores the
    ''' result, and sets Amount if it always calculates or if the value changed and the expression
    ''' references boxes. Without Force, only AlwaysCalculate boxes are recomputed. Every call marks
    ''' the box dirty so it is saved.
    ''' </summary>
    Friend Sub Calculate(Optional ByVal Force As Boolean = False)
      ' Property checks are bypassed so Amount can be assigned even on boxes that CanWriteProperty
      ' makes read-only.
      Using BypassPropertyChecks
        If Force Then
          _calculated = False
          If Not _Calculate Then
            If _calculatedAmount <> Me._SavedPreviousCalculatedAmount Then
              ' Without ShowDecimals, amounts are truncated toward zero, so 12.75 becomes 12 and
              ' -3.6 becomes -3.
              Me.Amount = If(Me._showDecimals, _calculatedAmount, Decimal.Truncate(_calculatedAmount))
            End If
          Else
            Dim amnt As Decimal = CalculateBox(Force)
            amnt = If(Me._showDecimals, amnt, Decimal.Truncate(amnt))
            Me._calculatedAmount = amnt

            If Me.AlwaysCalculate Then
              Me.Amount = amnt
            ElseIf _calculatedAmount <> Me._SavedPreviousCalculatedAmount AndAlso Me._Expresion.Contains("[") Then
              Me.Amount = amnt
            End If

          End If
        ElseIf Me.AlwaysCalculate Then
          _calculated = False

          Dim amnt As Decimal = CalculateBox(Force)
          amnt = If(Me._showDecimals, amnt, Decimal.Truncate(amnt))
          Me.Amount = amnt
        End If
        MyBase.MarkDirty()
        Me._calculated = True
      End Using

    End Sub

    ''' <summary>
    ''' Substitutes each referenced box's calculated amount into the expression without triggering
    ''' any recalculation, then evaluates it. A box with no expression returns its own calculated
    ''' amount.
    ''' </summary>
    Private Function GetCalculatedAmount() As Decimal
      Dim amnt As Decimal
      If Not String.IsNullOrEmpty(Me._Expresion) Then
        Dim expr As String = Me._Expresion
        For Each tb As TaxBox In CType(Parent, TaxBoxList)
          If expr.Contains(String.Format("[{0}]", tb.Code)) Then
            expr = expr.Replace(String.Format("[{0}]", tb.Code), tb._calculatedAmount.ToString)
          End If
        Next
        Try
          ' The VBScript engine evaluates the text first. If it throws, MathsExpressionParser
          ' computes the value instead.
          Dim objScript As New MSScriptControl.ScriptControl
          objScript.Language = "VBSCRIPT"
          amnt = Convert.ToDecimal(objScript.Eval(expr))
        Catch
          Dim parser As New MathsExpressionParser()
          amnt = parser.Calculate(expr)
        End Try
      Else
        amnt = Me._calculatedAmount
      End If
      Return amnt
    End Function

    Private Function CalculateBox(ByVal Force As Boolean) As Decimal
      Dim amnt As Decimal
      ' Static, so this instance keeps the compiled pattern across calls. It matches bracketed
      ' tokens such as [A1] or [GST] that are left after substitution.
      Static placeholderRegex As New Regex("\[[A-Za-z]*\d*[A-Za-z]*\]")

      If Not String.IsNullOrEmpty(Me._Expresion) Then
        Dim expr As String = Me._Expresion
        For Each tb As TaxBox In CType(Parent, TaxBoxList)
          If expr.Contains(String.Format("[{0}]", tb.Code)) Then
            ' A self-reference not yet computed in this pass uses the fetched values: the
            ' calculated amount if the box is editable, otherwise the initial transaction amount.
            If Not tb._calculated AndAlso tb.Equals(Me) Then
              'If test is the same as the current guy
              'Then quick - set it to the values we have
              expr = expr.Replace(String.Format("[{0}]", tb.Code), If(tb.IsEditable, tb._calculatedAmount.ToString, tb._initialValue.ToString))
            Else
              'Ok - so we just replace it with any value we have
              If Not tb._calculated AndAlso Not tb.Equals(Me) Then tb.Calculate(Force)
              ' Another box is calculated first if this pass has not done so yet, and then its
              ' Amount is substituted, so dependencies resolve recursively through Calculate.
              expr = expr.Replace(String.Format("[{0}]", tb.Code), tb.Amount.ToString)
            End If
          End If
        Next

        ' Bracket tokens that matched no box code are replaced with 0, so "[X9]+5" is evaluated as
        ' "0+5".
        Try
          'Remove any unrecognised placeholders
          expr = placeholderRegex.Replace(expr, "0")
          Dim objScript As New MSScriptControl.ScriptControl
          objScript.Language = "VBSCRIPT"
          amnt = Convert.ToDecimal(objScript.Eval(expr))
        Catch
          Dim parser As New MathsExpressionParser()
          amnt = parser.Calculate(expr)
        End Try
      Else
        ' A box with no expression returns its current Amount unchanged.
        amnt = Me.Amount
      End If
      Return amnt
    End Function

    ''' <summary>
    ''' Denies writes to Amount on non-editable boxes. Other properties follow the base rules.
    ''' </summary>
    Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
      If propertyName.Equals(AmountProperty.Name) AndAlso Not Me._isEditable Then
        Return False
      End If
      Return MyBase.CanWriteProperty(propertyName)
    End Function

#End Region

#Region "Constructor"
    Private Sub New()
      Me.DisableIEditableObject = True
    End Sub

#End Region

#Region "Data Access"

    ''' <summary>
    ''' Builds one box from the reader's current row through the child data portal.
    ''' </summary>
    Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As TaxBox
      Return DataPortal.FetchChild(Of TaxBox)(edr)
    End Function

#End Region

#Region "Support Imp"
    ''' <summary>
    ''' Insert and update both call the same merge procedure, so new and existing boxes are stored
    ''' the same way.
    ''' </summary>
    Protected Overloads Sub Child_Insert(ByVal parent As CloseTaxPeriod)
      DoInsertUpdate(parent)
    End Sub

    Protected Overloads Sub Child_Update(ByVal parent As CloseTaxPeriod)
      DoInsertUpdate(parent)
    End Sub

    Protected Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
      With edr
        _Id = .GetInteger("TaxBoxId")
        _Code = .GetString("Code")
        _Description = .GetString("Description")
        _calculationSheet = .GetBoolean("IsCalculationSheet")
        _Expresion = .GetString("Expression")
        _isEditable = .GetBoolean("IsEditable")
        _showDecimals = .GetBoolean("ShowDecimal")
        _isComparable = .GetBoolean("IsComparable")
        ' Reported as calculatable through ITaxBox when either its tax code or its account is
        ' active. This is separate from the IsCalculatable column held in _Calculate.
        _isCalculateable = .GetBoolean("TaxCodeActive") OrElse .GetBoolean("AccountActive")
        _Calculate = .GetBoolean("IsCalculatable")
        _SavedPreviousCalculatedAmount = .GetDecimal("CalculatedValue")
        _calculatedAmount = .GetDecimal("TransactionAmount")
        _initialValue = .GetDecimal("TransactionAmount")
        LoadProperty(AmountProperty, .GetDecimal("Value"))
        Me._taxPeriodId = .GetInteger("TaxPeriodId")
        ' A zero TaxPeriodId marks the box new. Its save still runs the same merge as an update.
        If Me._taxPeriodId = 0 Then MarkNew()
        ' Truncation is applied at load, so the comparisons in Calculate use whole numbers for
        ' boxes without decimals.
        If Not Me._showDecimals Then
          _SavedPreviousCalculatedAmount = Decimal.Truncate(Me._SavedPreviousCalculatedAmount)
          _calculatedAmount = Decimal.Truncate(Me._calculatedAmount)
          LoadProperty(AmountProperty, Decimal.Truncate(Me.Amount))
        End If
      End With
    End Sub

    ''' <summary>
    ''' Deleting a box as a child writes nothing to the database.
    ''' </summary>
    Protected Overrides Sub Child_DeleteSelf()
      ' empty by intent
    End Sub

    ''' <summary>
    ''' Merges Amount and the calculated amount into the period totals, keyed by the parent's period
    ''' id and this box's id.
    ''' </summary>
    Private Sub DoInsertUpdate(ByVal parent As CloseTaxPeriod)
      Using ctx As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand
          With cmd
            .CommandType = CommandType.StoredProcedure
            .CommandText = "[ba].[mergeTaxPeriodTotals]"
            With .Parameters
              .AddWithValue("@TaxPeriodId", parent.Id)
              .AddWithValue("@TaxBoxId", Me.Id)
              .AddWithValue("@Value", Me.Amount)
              .AddWithValue("@CalculatedValue", Me._calculatedAmount)
            End With
            .ExecuteNonQuery()
          End With
        End Using
      End Using
    End Sub
#End Region

  End Class
End Namespace
