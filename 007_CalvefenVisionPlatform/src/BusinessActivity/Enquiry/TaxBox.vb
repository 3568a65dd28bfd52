Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace BusinessActivity.Enquiry
  ''' <summary>
  ''' Read-only snapshot of one tax box row. Its Amount can be recalculated from an expression that
  ''' refers to other boxes in the same TaxBoxList by their code in square brackets.
  ''' </summary>
  <Serializable()>
  Public Class TaxBox : Inherits CalvefenReadOnlyBase(Of TaxBox) : Implements Transaction.ITaxBox

    ''' <summary>
    ''' Formula text. Each "[Code]" in it is replaced with a number before evaluation, and a null or
    ''' empty expression means the box has no formula.
    ''' </summary>
    Private _Expression As String
    ''' <summary>
    ''' Copy of CalculatedValue taken at fetch. Calculate compares it with _calculatedAmount to
    ''' decide whether a stored amount should be refreshed.
    ''' </summary>
    Private _SavedPreviousCalculatedAmount As Decimal
    Private _Calculate As Boolean

    ''' <summary>
    ''' True only for calculatable boxes that the user cannot edit. Every Calculate call, forced or
    ''' not, overwrites Amount for these boxes.
    ''' </summary>
    Friend ReadOnly Property AlwaysCalculate As Boolean
      Get
        Return _Calculate AndAlso Not _isEditable
      End Get
    End Property

    Private _Id As Integer
    Public Overrides ReadOnly Property Id As Integer Implements Transaction.ITaxBox.Id
      Get
        Return _Id
      End Get
    End Property

    Private _Code As String
    Public ReadOnly Property Code As String Implements Transaction.ITaxBox.Code
      Get
        Return _Code
      End Get
    End Property

    Private _Description As String
    Public ReadOnly Property Description As String Implements Transaction.ITaxBox.Description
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
    Public ReadOnly Property IsCalculateable As Boolean Implements Transaction.ITaxBox.IsCalculateable
      Get
        Return _isCalculateable
      End Get
    End Property

    Private _isComparable As Boolean
    Public ReadOnly Property IsComparable As Boolean Implements Transaction.ITaxBox.IsComparable
      Get
        Return _isComparable
      End Get

    End Property

    Private _AmountProperty As Decimal
    Public ReadOnly Property Amount As Decimal Implements Transaction.ITaxBox.Amount
      Get
        Return _AmountProperty
      End Get
    End Property

    Private _taxPeriodId As Integer
    Private ReadOnly Property ITaxBox_TaxPeriodId As Integer Implements Transaction.ITaxBox.TaxPeriodId
      Get
        Return _taxPeriodId
      End Get
    End Property

    ''' <summary>
    ''' Fetches this box's period transactions through TaxPeriodTransactionInfoList and returns them
    ''' as a new interface-typed list.
    ''' </summary>
    Public Function GetTaxBoxTransactions() As List(Of Transaction.ITaxPeriodTransactionInfo) Implements Transaction.ITaxBox.GetTaxBoxTransactions
      Return TaxPeriodTransactionInfoList.GetList(Me).Cast(Of Transaction.ITaxPeriodTransactionInfo).ToList()
    End Function

    Private Sub New()
      ' require use of factory methods
    End Sub


    ''' <summary>
    ''' The child data portal creates the instance and calls Child_Fetch with this same reader, so
    ''' the reader must already be positioned on a row.
    ''' </summary>
    Friend Shared Function GetObject(edr As Core.Data.ExtendedSafeDataReader) As TaxBox

      Return DataPortal.FetchChild(Of TaxBox)(edr)

    End Function

    ''' <summary>
    ''' Both _SavedPreviousCalculatedAmount and _calculatedAmount are read from CalculatedValue, so
    ''' they start out equal. Amount comes from the separate Value column.
    ''' </summary>
    Protected Sub Child_Fetch(edr As Core.Data.ExtendedSafeDataReader)

      With edr
        _Id = .GetInteger("TaxBoxId")
        _Code = .GetString("Code")
        _Description = .GetString("Description")
        _calculationSheet = .GetBoolean("IsCalculationSheet")
        _Expression = .GetString("Expression")
        _isEditable = .GetBoolean("IsEditable")
        _showDecimals = .GetBoolean("ShowDecimal")
        _isComparable = .GetBoolean("IsComparable")
        ' A box counts as calculateable when either its tax code or its account is active.
        _isCalculateable = .GetBoolean("TaxCodeActive") OrElse .GetBoolean("AccountActive")
        _Calculate = .GetBoolean("IsCalculatable")
        _SavedPreviousCalculatedAmount = .GetDecimal("CalculatedValue")
        _calculatedAmount = .GetDecimal("CalculatedValue")
        _AmountProperty = .GetDecimal("Value")
        _taxPeriodId = .GetInteger("TaxPeriodId")

        ' When decimals are hidden, all three amounts lose their fractional part toward zero. For
        ' example, 123.99 becomes 123 and -123.99 becomes -123.
        If Not _showDecimals Then
          _SavedPreviousCalculatedAmount = Decimal.Truncate(_SavedPreviousCalculatedAmount)
          _calculatedAmount = Decimal.Truncate(_calculatedAmount)
          _AmountProperty = Decimal.Truncate(Amount)
        End If
      End With

    End Sub


    ' Flag used by Recalculate only
    Private _calculated As Boolean = False

    ''' <summary>
    ''' Force is used by the list's recalculate-everything pass. Without Force, only AlwaysCalculate
    ''' boxes are updated, so other boxes keep their loaded Amount.
    ''' </summary>
    Friend Sub Calculate(parent As TaxBoxList, Optional Force As Boolean = False)
      If Force Then

        ' Work out if we've already done our calc
        _calculated = False

        ' A non-calculatable box never evaluates its expression. Amount is copied from the
        ' calculated amount only when it differs from the saved snapshot.
        If Not _Calculate Then
          ' if this box is non-calculatable then 
          ' check to see if the setting for comparable flag
          ' has changed
          If _calculatedAmount <> _SavedPreviousCalculatedAmount Then
            _AmountProperty = If(_showDecimals, _calculatedAmount, Decimal.Truncate(_calculatedAmount))
          End If
        Else
          Dim calc As Decimal = CalculateBox(parent, Force)

          calc = If(_showDecimals, calc, Decimal.Truncate(calc))

          ' AlwaysCalculate boxes take the fresh result. Other boxes are refreshed only if their
          ' calculated value has drifted from the snapshot and their expression refers to other
          ' boxes.
          If AlwaysCalculate Then
            _AmountProperty = calc
          ElseIf _calculatedAmount <> _SavedPreviousCalculatedAmount AndAlso _
           _Expression.Contains("[") Then

            ' for boxes with expressions
            ' must get the reevaluation
            _calculatedAmount = GetCalculatedAmount(parent)
            _AmountProperty = calc

          End If
        End If

        ' Marks the box as done, so later CalculateBox calls in this pass read its Amount instead
        ' of calculating it again.
        _calculated = True
      Else

        ' we are calculating a box not being recalculating and
        ' we don't want to affect the other boxes' calc values
        If AlwaysCalculate Then
          ' Reset so that a self-reference inside CalculateBox uses the old calculated amount
          ' rather than the current Amount.
          _calculated = False
          Dim calc As Decimal = CalculateBox(parent, Force)

          calc = If(_showDecimals, calc, Decimal.Truncate(calc))
          _AmountProperty = calc
          _calculated = True
        End If
      End If

    End Sub


    ''' <summary>
    ''' Works like CalculateBox, but substitutes every referenced box's stored calculated amount,
    ''' never its Amount. It never triggers a calculation of another box. With no expression it
    ''' returns the current calculated amount.
    ''' </summary>
    Private Function GetCalculatedAmount(parent As TaxBoxList) As Decimal


      Dim retval As Decimal
      Dim expr As String

      If Not String.IsNullOrEmpty(_Expression) Then
        expr = _Expression

        ' String.Replace swaps every occurrence of a code. For example, "[1]+[2]" with box 1 at 10
        ' and box 2 at 5 becomes "10+5", which evaluates to 15.
        For Each box As TaxBox In parent

          ' if an expression contains the code of the current box
          ' we are calculating then we substitute the old calculated
          ' value.
          If expr.Contains(String.Format("[{0}]", box.Code)) Then
            expr = expr.Replace(String.Format("[{0}]", box.Code),
                                box._calculatedAmount.ToString())
          End If
        Next

        ' The expression is evaluated first with the VBScript ScriptControl. Any exception,
        ' whether from creating the control, evaluating, or converting the result, falls back to
        ' MathsExpressionParser.
        Try
          Dim sc As New MSScriptControl.ScriptControl
          sc.Language = "VBSCRIPT"
          retval = Convert.ToDecimal(sc.Eval(expr))
        Catch
          retval = New Core.MathsExpressionParser().Calculate(expr)
        End Try

      Else
        retval = _calculatedAmount
      End If

      Return retval

    End Function

    ''' <summary>
    ''' Evaluates this box's expression. A reference to this box itself, while it is not yet marked
    ''' calculated, uses its old calculated amount. Every other referenced box is calculated first
    ''' if needed, and then its Amount is used. With no expression it returns the current Amount.
    ''' </summary>
    Private Function CalculateBox(parent As TaxBoxList, Force As Boolean) As Decimal

      Dim retval As Decimal
      Dim expr As String

      If Not String.IsNullOrEmpty(_Expression) Then
        expr = _Expression

        For Each box As TaxBox In parent

          ' if an expression contains the code of the current box
          ' we are calculating then we substitute the old calculated
          ' value.
          If expr.Contains(String.Format("[{0}]", box.Code)) Then

            'we don't have a new value for the current box we are calculating
            If Not box._calculated AndAlso box.Equals(Me) Then
              expr = expr.Replace(String.Format("[{0}]", box.Code),
                                  box._calculatedAmount.ToString())
            Else
              'if we have not calculated a new value for the box we are using
              'in the expression, then do it now
              If Not box._calculated AndAlso Not box.Equals(Me) Then
                ' The referenced box is calculated on demand with the same Force flag, so
                ' dependencies resolve whatever order the list is in. Without Force, only
                ' AlwaysCalculate boxes actually change here.
                box.Calculate(parent, Force)
              End If
              'we already have a new calculated value, so use it
              expr = expr.Replace(String.Format("[{0}]", box.Code),
                                  box.Amount.ToString())
            End If
          End If
        Next

        Try
          Dim sc As New MSScriptControl.ScriptControl
          sc.Language = "VBSCRIPT"
          retval = Convert.ToDecimal(sc.Eval(expr))
        Catch
          retval = New Core.MathsExpressionParser().Calculate(expr)
        End Try

      Else
        retval = Amount
      End If

      Return retval

    End Function

  End Class

  ''' <summary>
  ''' Read-only list of the tax boxes for one period. For a period that is still open, every box is
  ''' recalculated as soon as the list is loaded.
  ''' </summary>
  <Serializable()>
  Public Class TaxBoxList : Inherits CalvefenReadOnlyListBase(Of TaxBoxList, TaxBox)

#Region " Factory Methods "

    Private Sub New()
      ' require use of factory methods
    End Sub

    ''' <summary>
    ''' The isClosed value is not sent to the database. It only decides whether the boxes are
    ''' recalculated after loading.
    ''' </summary>
    Public Shared Function GetList(taxPeriodId As Integer,
                                   isClosed As Boolean) As TaxBoxList

      Return DataPortal.FetchChild(Of TaxBoxList)(taxPeriodId, isClosed)

    End Function
#End Region

#Region " Data Access "

    Private Sub Child_Fetch(taxPeriodId As Integer,
                            isClosed As Boolean)

      ' Read-only mode and change events are suspended so that Add works while loading. Both are
      ' restored at the end.
      Me.RaiseListChangedEvents = False
      Me.IsReadOnly = False

      Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd = ctx.Connection.CreateCommand
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[ba].[getTaxBoxEnquiry]"
          cmd.Parameters.AddWithValue("@TaxPeriodId", taxPeriodId)

          Using edr As New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
            While edr.Read
              ' The reader is handed to each child while it sits on the current row, giving one
              ' TaxBox per result row.
              Me.Add(TaxBox.GetObject(edr))
            End While
          End Using
        End Using
      End Using

      If Not isClosed Then
        ' this is an active period so we need to attempt to recalculate everything on
        ' the screen
        Me.ToList().ForEach(Sub(obj) obj.Calculate(Me, True))
      End If

      Me.IsReadOnly = True
      Me.RaiseListChangedEvents = True

    End Sub

#End Region

  End Class

End Namespace
