' Turns an expression set into a compiled Action that recalculates every item whose expression is
' set. GetCalcFunc emits one static Calculate method that takes the set. For each item,
' CreateExpression adds a local fetched by code through GetItem, then a SetValue call whose
' argument is the item's expression with each [Code] token rewritten into VB. Referenced items are
' emitted first by recursion, and a shared set of codes keeps each item declared only once.
Imports System.CodeDom
Imports System.Text.RegularExpressions

Namespace ExpressionSet
  Friend Module ExpressionSetCompiler
    ''' <summary>
    ''' Matches one [Code] token with no nested brackets; group 1 is the code.
    ''' </summary>
    Dim tokenFinder As New Regex("\[([^\[\]]+)\]")

    Private Sub CreateExpression(Of V As IExpressionValue, T As IExpressionSet(Of V))(ByVal expressionSet As T, ByVal statements As CodeStatementCollection, ByVal getitem As CodeMethodReferenceExpression, ByVal tb As V, ByVal defined As HashSet(Of String))
      ' Also ends recursion when items refer to each other, since a repeat visit stops here.
      If defined.Contains(tb.Code) Then
        Exit Sub
      End If
      defined.Add(tb.Code)

      Dim itemInvoke As CodeMethodInvokeExpression
      itemInvoke = New CodeMethodInvokeExpression(getitem, New CodeExpression() {New CodePrimitiveExpression(tb.Code)})
      statements.Add(New CodeVariableDeclarationStatement(GetType(V), String.Format("Item_{0}", tb.Id), itemInvoke))

      Dim expressionText As String
      expressionText = tb.Expression
      If String.IsNullOrWhiteSpace(expressionText) Then
        Exit Sub
      End If

      ' The item's own token reads its InitialValue rather than its Value.
      expressionText = expressionText.Replace(String.Format("[{0}]", tb.Code), String.Format("Item_{0}.InitialValue", tb.Id))

      ' Resolves tokens one at a time until none remain, and Replace swaps every occurrence of a
      ' token at once. For example, item A (Id 1) "[A] + [B] * 2", with B (Id 2) having no
      ' expression, emits Item_1 = GetItem("A"), Item_2 = GetItem("B"), then
      ' Item_1.SetValue(Item_1.InitialValue + Item_2.Value * 2).
      Do
        Dim tokenMatch As Match = tokenFinder.Match(expressionText)
        If Not tokenMatch.Success Then Exit Do

        Dim childCode = tokenMatch.Groups(1).Value
        ' Codes that GetItem does not resolve become the literal 0.
        Dim childValue As String = "0"

        Dim child As V = expressionSet.GetItem(childCode)
        If Not child Is Nothing Then
          CreateExpression(Of V, T)(expressionSet, statements, getitem, child, defined)
          childValue = String.Format("Item_{0}.Value", child.Id)
        End If

        expressionText = expressionText.Replace(tokenMatch.Value, childValue)

      Loop

      ' Emitted verbatim, so the rewritten text must be valid in the provider's language, which is
      ' VB by default.
      Dim tbExpression As New CodeSnippetExpression(expressionText)
      Dim tbVar As New CodeVariableReferenceExpression(String.Format("Item_{0}", tb.Id))
      Dim tbMRE As New CodeMethodReferenceExpression(tbVar, "SetValue")
      Dim tbMIE As New CodeMethodInvokeExpression(tbMRE, tbExpression)
      statements.Add(tbMIE)

    End Sub

    Public Function GetCalcFunc(Of V As IExpressionValue, T As IExpressionSet(Of V))(ByVal expressionSet As T) As Action(Of T)
      Dim assembly As New DynamicAssembly
      Dim dt As New DynamicCodeDomType("Expression", "ExpressionCalc")
      assembly.Add(dt)

      'NOTE: type T is used to give the generated method an implied CallingTypeExpression 
      Dim delegateType As Type = GetType(Action(Of T))
      ' References this assembly for the set and item types, then Csla, then the assembly holding
      ' System.Linq.
      dt.CompilationUnit.ReferencedAssemblies.Add(GetType(ExpressionSetCompiler).Assembly.Location)
      dt.CompilationUnit.ReferencedAssemblies.Add(GetType(Csla.CommandBase).Assembly.Location)
      dt.CompilationUnit.ReferencedAssemblies.Add(GetType(System.Linq.IQueryable).Assembly.Location)

      Dim method As CodeMemberMethod = DynamicCodeDomType.CreateMethod(delegateType, "Calculate")
      dt.TypeDeclaration.Members.Add(method)

      Dim arg As CodeVariableReferenceExpression
      arg = New CodeVariableReferenceExpression(method.Parameters(0).Name)

      Dim getitem As CodeMethodReferenceExpression
      getitem = New CodeMethodReferenceExpression(arg, "GetItem")

      Dim defined As New HashSet(Of String)

      For Each tb As V In expressionSet
        If Not String.IsNullOrWhiteSpace(tb.Expression) Then
          CreateExpression(Of V, T)(expressionSet, method.Statements, getitem, tb, defined)
        End If
      Next

      ' Reports errors only from the calc type. When none were parsed, the failure carries an
      ' empty collection; otherwise the first error is shown with its underlined source line.
      If Not assembly.Compile() Is Nothing Then
        If dt.Errors.Count = 0 Then Throw New CompilationFailure(dt.Errors)
        Dim err As ErrorContext = dt.Errors(0)
        Throw New Exception(String.Format("Expression error;{2}{0}{2}{1}", err.UnderlinedSource, err.ErrorText, vbCrLf))
      End If

      Return dt.GetDelegate(delegateType, method.Name)

    End Function
  End Module
End Namespace
