' Compiles a set of dynamically built types into one library loaded into the current process, then
' hands back their compiled types and static methods as delegates. DynamicAssembly keys each
' DynamicType by its full type name. Compile passes their compile units to the CodeDOM compiler in
' dictionary order. On failure, ParseErrors maps each compiler output line back to the type at
' that position and attaches an ErrorContext to both the returned collection and that type. On
' success, each type's OnCompiled drops its CodeDOM tree, and GetCompiledType and GetDelegate
' later pull the type by name from the lazily loaded assembly.
Imports System.CodeDom
Imports System.CodeDom.Compiler
Imports System.Text.RegularExpressions

''' <summary>
''' Represents a collection of DynamicTypes, which can be compiled.
''' </summary>
Public Class DynamicAssembly
  ''' <summary>
  ''' Keyed by full type name, so adding a second type with the same name throws from
  ''' Dictionary.Add. The enumeration order here decides the index each unit gets in both Compile
  ''' and ParseErrors.
  ''' </summary>
  Private _types As New Dictionary(Of String, DynamicType)

  ''' <summary>
  ''' When True, the compiler gets /optimize and no debug information; when False, it gets debug
  ''' information instead.
  ''' </summary>
  Public Property Optimise As Boolean = True
  ''' <summary>
  ''' Its enum name, "VB" or "CSharp", is passed to CodeDomProvider.CreateProvider as the language
  ''' name.
  ''' </summary>
  Public Property Provider As ProviderType = ProviderType.VB

  Private _results As CompilerResults
  Private _Assembly As Reflection.Assembly
  Public ReadOnly Property Assembly As Reflection.Assembly
    Get
      ' Loads the compiled assembly on the first read after a successful Compile, then drops the
      ' CompilerResults. Before that, or after a failed Compile, it returns Nothing.
      If _Assembly Is Nothing And Not _results Is Nothing Then
        _Assembly = _results.CompiledAssembly
        _results = Nothing
      End If
      Return _Assembly
    End Get
  End Property

  Public Enum ProviderType
    CSharp = 0
    VB = 1
  End Enum

  ''' <summary>
  ''' Also sets the type's back-reference, so GetCompiledType can reach the compiled assembly.
  ''' </summary>
  Public Sub Add(dynamicType As DynamicType)
    _types.Add(dynamicType.TypeName, dynamicType)
    dynamicType.Assembly = Me
  End Sub

  Public Sub Remove(dynamicType As DynamicType)
    _types.Remove(dynamicType.TypeName)
    dynamicType.Assembly = Nothing
  End Sub

  ''' <summary>
  ''' Returns Nothing rather than throwing when the name is unknown.
  ''' </summary>
  Public Function GetDynamicType(typename As String) As DynamicType
    If _types.ContainsKey(typename) Then
      Return _types(typename)
    Else
      Return Nothing
    End If
  End Function

  ''' <summary>
  ''' Matches compiler output such as "path.N.vb(line) : error CODE: text" or
  ''' "path.N.cs(line,column): error CODE: text". Group 2 is N, the
  ''' index CodeDOM gives each temporary source file, in the order the units were passed.
  ''' </summary>
  Shared errorRegex As New Regex("^(.*\.([0-9]+)\.(?:vb|cs))\(([0-9]+)(?:,(?<col>[0-9]+))?\)\s*:\s*(error|warning)\s+([A-Z0-9]+)\s*:\s+(.*)$", RegexOptions.Singleline)
  ''' <summary>
  ''' Walks the raw compiler output rather than results.Errors, so it can capture the source and
  ''' underline lines the VB compiler prints after each message. Lines that don't match the pattern
  ''' are skipped, so the result can be an empty collection.
  ''' </summary>
  Private Function ParseErrors(results As CompilerResults) As CompilerErrorCollection
    Dim eLine As Integer = 0
    Dim errors As New CompilerErrorCollection()
    While eLine < results.Output.Count
      Dim msg As String = results.Output(eLine)
      Dim errorMatch As Match = errorRegex.Match(msg)
      If errorMatch.Success Then
        Dim errorFile As String = errorMatch.Groups(1).Value
        ' The index selects the DynamicType at that position in the dictionary's enumeration,
        ' which is the order Compile added the units. For example, an error in "x.1.vb" is charged
        ' to the second type.
        Dim typeIndex As Integer = Integer.Parse(errorMatch.Groups(2).Value)
        Dim td As DynamicType = _types.Values(typeIndex)
        ' The named group col is numbered after all unnamed groups, so groups 3 to 6 are line,
        ' severity, code and text.
        Dim lineNumber As Integer = Integer.Parse(errorMatch.Groups(3).Value)
        Dim errorType As String = errorMatch.Groups(4).Value
        Dim errorCode As String = errorMatch.Groups(5).Value
        Dim errorDescription As String = errorMatch.Groups(6).Value

        ' Expected VB layout: one line after the message, then the source line, then the "~"
        ' underline line. For a message at Output(k), the source is at k+2 and the mask at k+3,
        ' and scanning resumes at k+4. Output with a column has no source or underline lines.
        Dim sourceText As String = String.Empty
        Dim underline As String = String.Empty
        If Not errorMatch.Groups("col").Success Then
          eLine += 2
          sourceText = results.Output(eLine)
          eLine += 1
          underline = results.Output(eLine)
        End If

        '      [C]\test.vb(3) : error BC30001: Statement cannot appear wIthin a method body.End of method assumed.
        Dim ce As New ErrorContext(errorFile,
                                   lineNumber,
                                   0,
                                   errorType,
                                   errorCode,
                                   errorDescription,
                                   sourceText,
                                   underline)

        ' Each error is recorded twice: in the returned collection and on the owning type, whose
        ' list Compile cleared beforehand.
        errors.Add(ce)
        td.Errors.Add(ce)
      End If
      ' Steps past the message line, or past the underline line when the two extra lines were
      ' consumed.
      eLine += 1
    End While
    Return errors
  End Function

  ''' <summary>
  ''' Returns Nothing both when there is nothing to compile and on success. On failure it returns
  ''' the parsed errors, leaves _results untouched and skips OnCompiled, so the compile units stay
  ''' available.
  ''' </summary>
  Public Function Compile() As CompilerErrorCollection
    Dim compilations As New List(Of CodeCompileUnit)

    For Each td As DynamicType In _types.Values
      compilations.Add(td.CompilationUnit)
      ' Clears errors from an earlier attempt, so each type holds only those of this run.
      td.Errors.Clear()
    Next

    If compilations.Count = 0 Then Return Nothing

    ' Builds a library and loads it into the current process.
    Dim options As New System.CodeDom.Compiler.CompilerParameters With
      {
      .GenerateExecutable = False,
      .GenerateInMemory = True,
      .CompilerOptions = "/target:library",
      .IncludeDebugInformation = Not Optimise
      }

    If Optimise Then
      options.CompilerOptions &= " /optimize"
    End If

    ' Using disposes the provider, but the CompilerResults it produced stay referenced through
    ' _results until Assembly is first read.
    Using codeProvider As CodeDom.Compiler.CodeDomProvider = CodeDom.Compiler.CodeDomProvider.CreateProvider(Me.Provider.ToString)
      Dim results As CompilerResults = codeProvider.CompileAssemblyFromDom(options, compilations.ToArray())
      If results.Errors.HasErrors Then
        Return ParseErrors(results)
      End If
      _results = results
    End Using

    ' Each type releases its CodeDOM state once the assembly exists; later lookups go through
    ' Assembly and GetCompiledType.
    For Each td As DynamicType In _types.Values
      td.OnCompiled()
    Next

    Return Nothing
  End Function

  ''' <summary>
  ''' Turns any non-Nothing result from Compile into a CompilationFailure carrying the full
  ''' collection, even when that collection is empty.
  ''' </summary>
  Public Sub CompileOrThrow()
    Dim errors As CompilerErrorCollection = Me.Compile()
    If Not errors Is Nothing Then
      Throw New CompilationFailure(errors)
    End If
  End Sub

End Class

''' <summary>
''' A compiler error that also keeps the offending source line and the compiler's "~" underline, so
''' callers can show where in the line the error lies.
''' </summary>
Public Class ErrorContext
  Inherits CompilerError

  Public Sub New(fileName As String, line As Integer, column As Integer, severity As String, errorNumber As String, errorText As String, source As String, underline As String)
    MyBase.New(fileName, line, column, errorNumber, errorText)
    ' Only the exact text "warning", as captured by the regex, marks the entry as a warning.
    Me.IsWarning = severity = "warning"
    Me.SourceLine = source
    Me.UnderlineMask = underline
  End Sub

  Public ReadOnly SourceLine As String
  Public ReadOnly UnderlineMask As String

  ''' <summary>
  ''' Copies the source and appends U+0332 combining low line after each character whose mask
  ''' position is "~", so the marked span renders underlined. For example, source "a = bb" with mask
  ''' "    ~~" gives "a = b", low line, "b", low line. Only as many characters as the mask holds are
  ''' kept, and SourceLine must be at least that long.
  ''' </summary>
  ReadOnly Property UnderlinedSource As String
    Get
      Dim underline As New Text.StringBuilder

      Dim combiningLowLine As Char = ChrW(&H332)

      Dim sourceChars As Char() = SourceLine.ToCharArray
      Dim maskChars As Char() = UnderlineMask.ToCharArray

      For si = 0 To UnderlineMask.Length - 1
        underline.Append(sourceChars(si))
        If maskChars(si) = "~"c Then
          underline.Append(combiningLowLine)
        End If
      Next

      Return underline.ToString
    End Get
  End Property
End Class

''' <summary>
''' Raised by CompileOrThrow and the expression compiler. Its Message holds only the first error's
''' text, while ToString lists more.
''' </summary>
Public Class CompilationFailure
  Inherits Exception

  Public Sub New(errors As CompilerErrorCollection)
    MyBase.New(String.Format("Compilation failure:{0}{1}", vbCrLf, If(errors.Count > 0, errors(0).ErrorText, String.Empty)))
    Me.errors = errors
  End Sub

  ''' <summary>
  ''' Returns every error text, one per line, with no file or position.
  ''' </summary>
  Public Function ErrorMessages() As String
    Dim result As New Text.StringBuilder
    For Each comp As CompilerError In errors
      result.AppendLine(comp.ErrorText)
    Next
    Return result.ToString
  End Function

  ''' <summary>
  ''' Lists at most ten errors as "file line.column: text" and writes "More..." on reaching the
  ''' eleventh, then appends the base exception text. Column is 0 for errors built by ParseErrors.
  ''' </summary>
  Public Overrides Function ToString() As String
    Dim result As New Text.StringBuilder(String.Format("Compilation Errors:{0}", vbCrLf))
    Dim errorCount As Integer = 0
    For Each comp As CompilerError In errors
      errorCount = errorCount + 1
      If errorCount > 10 Then
        result.Append(String.Format("More...{0}", vbCrLf))
        Exit For
      End If
      result.Append(String.Format("{0} {1}.{2}: {3}{4}", comp.FileName, comp.Line, comp.Column, comp.ErrorText, vbCrLf))
    Next
    result.Append(MyBase.ToString)

    Return result.ToString
  End Function

  Public ReadOnly errors As CompilerErrorCollection
End Class

''' <summary>
''' Builds a public class inside one namespace through CodeDOM. The namespace and declaration are
''' exposed so callers can add imports and members before compiling.
''' </summary>
Public Class DynamicCodeDomType
  Inherits DynamicType

  Public Sub New(nameSpaceName As String, typeName As String)
    ' TypeName becomes "Namespace.Type", or just the type name when the namespace is blank,
    ' matching the full name reflection uses in GetCompiledType. For example, ("Expression",
    ' "ExpressionCalc") gives "Expression.ExpressionCalc".
    MyBase.New(If(String.IsNullOrWhiteSpace(nameSpaceName), typeName, String.Format("{0}.{1}", nameSpaceName, typeName)))

    CompilationUnit = New CodeCompileUnit()
    [NameSpace] = New CodeDom.CodeNamespace(nameSpaceName)
    CompilationUnit.Namespaces.Add([NameSpace])

    TypeDeclaration = New CodeDom.CodeTypeDeclaration With
      {
      .IsClass = True,
      .Name = typeName,
      .Attributes = MemberAttributes.Public
      }
    [NameSpace].Types.Add(TypeDeclaration)

  End Sub

  Public Property [NameSpace] As CodeDom.CodeNamespace
  Public Property TypeDeclaration As CodeDom.CodeTypeDeclaration

  Public Sub AddImport(import As String)
    [NameSpace].Imports.Add(New CodeDom.CodeNamespaceImport(import))
  End Sub

  ''' <summary>
  ''' Copies the return type, parameter types and parameter names of the signature into a public
  ''' static method with an empty body. It is static because GetDelegate binds it with
  ''' Delegate.CreateDelegate and no target object.
  ''' </summary>
  Public Shared Function CreateMethod(methodSignature As Reflection.MethodInfo, methodName As String) As CodeMemberMethod
    Dim method As New CodeDom.CodeMemberMethod With
      {
      .Name = methodName,
      .ReturnType = New CodeDom.CodeTypeReference(methodSignature.ReturnType),
      .Attributes = MemberAttributes.Public Or MemberAttributes.Static
      }

    For Each parameter As Reflection.ParameterInfo In methodSignature.GetParameters
      method.Parameters.Add(New CodeDom.CodeParameterDeclarationExpression(parameter.ParameterType, parameter.Name))
    Next
    Return method
  End Function

  Public Shared Function CreateMethod(methodSignature As Reflection.MethodInfo) As CodeMemberMethod
    Return CreateMethod(methodSignature, methodSignature.Name)
  End Function

  ''' <summary>
  ''' Uses the delegate's Invoke method as the signature and rejects any type not derived from
  ''' Delegate.
  ''' </summary>
  Public Shared Function CreateMethod(delegateType As Type, methodName As String) As CodeMemberMethod
    If Not GetType(System.Delegate).IsAssignableFrom(delegateType) Then
      Throw New ArgumentException("Expected delegate type")
    End If

    Dim methodSignature = delegateType.GetMethod("Invoke")
    If methodSignature Is Nothing Then
      Throw New ArgumentException("Expected delegate type")
    End If

    Return CreateMethod(methodSignature, methodName)
  End Function

  ''' <summary>
  ''' Each call builds and compiles its own single-type assembly, "DynamicNamespace.DynamicClass",
  ''' with a static Invoke holding the given statements and references to mscorlib, System and
  ''' Windows Forms. Compile errors surface as CompilationFailure; otherwise the returned delegate
  ''' is bound to the compiled method.
  ''' </summary>
  Public Shared Function CompileDelegate(DelegateType As Type, MethodBody() As CodeDom.CodeStatement, Optional Provider As DynamicAssembly.ProviderType = DynamicAssembly.ProviderType.VB) As [Delegate]
    Dim codeAssembly As New DynamicAssembly

    Dim dt As New DynamicCodeDomType("DynamicNamespace", "DynamicClass")
    codeAssembly.Add(dt)
    dt.CompilationUnit.ReferencedAssemblies.Add("mscorlib.dll")
    dt.CompilationUnit.ReferencedAssemblies.Add("System.dll")
    dt.CompilationUnit.ReferencedAssemblies.Add("System.Windows.Forms.dll")

    dt.AddImport("System")
    dt.AddImport("System.Windows.Forms")

    Dim method As CodeMemberMethod = DynamicCodeDomType.CreateMethod(DelegateType, "Invoke")
    dt.TypeDeclaration.Members.Add(method)

    method.Statements.AddRange(MethodBody)

    codeAssembly.CompileOrThrow()

    Return dt.GetDelegate(DelegateType, method.Name)
  End Function

  ''' <summary>
  ''' Drops the namespace and declaration along with the unit, so the CodeDOM tree can be released;
  ''' both are Nothing from here on.
  ''' </summary>
  Overrides Sub OnCompiled()
    MyBase.OnCompiled()
    [NameSpace] = Nothing
    TypeDeclaration = Nothing
  End Sub
End Class

''' <summary>
''' Holds one type's compile unit, its name as reflection will see it, and the errors charged to it
''' by the last Compile.
''' </summary>
Public Class DynamicType
  Property CompilationUnit As CodeCompileUnit
  ReadOnly Property Errors As CompilerErrorCollection = New CompilerErrorCollection()
  ''' <summary>
  ''' Set by DynamicAssembly.Add and cleared by Remove; GetCompiledType reads the compiled assembly
  ''' through it.
  ''' </summary>
  Friend Assembly As DynamicAssembly
  Private _typeName As String

  ''' <summary>
  ''' Case-insensitive, so both C# "class" and VB "Class" match; names may include dots and
  ''' underscores.
  ''' </summary>
  Shared cnRegex As New Regex("class\s+([a-z0-9_.]+)", RegexOptions.IgnoreCase)
  Shared nsRegex As New Regex("namespace\s+([a-z0-9_.]+)", RegexOptions.IgnoreCase)

  ''' <summary>
  ''' Creates an instance of DynamicType when the CompilationUnit is known to have a defined class name.
  ''' </summary>
  Protected Sub New(typeName As String)
    _typeName = typeName
  End Sub


  ''' <summary>
  ''' Creates an instance of DynamicType from source code, extracting the name of the type from the code if possible.
  ''' </summary>
  Public Shared Function FromSource(source As String) As DynamicType
    Dim foundName As String = ""

    Dim found As Match
    ' Takes the first class keyword found anywhere in the text. For example, "Namespace Tools ...
    ' Class Calc" yields "Tools.Calc".
    found = cnRegex.Match(source)

    If Not found.Success Then Throw New ArgumentException("Expected to find ""class [name]""")
    foundName = found.Groups(1).Value

    ' Without a namespace match, the bare class name is kept.
    found = nsRegex.Match(source)

    If found.Success Then
      foundName = String.Format("{0}.{1}", found.Groups(1).Value, foundName)
    End If

    ' The raw text becomes a snippet unit, so its syntax is only checked when the assembly
    ' compiles.
    Return New DynamicType(foundName) With {.CompilationUnit = New CodeSnippetCompileUnit(source)}
  End Function

  ReadOnly Property TypeName As String
    Get
      Return _typeName
    End Get
  End Property

  Private _type As Type
  ''' <summary>
  ''' Caches the type after the first lookup. It needs Add and a successful Compile first, and
  ''' asm.GetType returns Nothing when TypeName names no type in the assembly.
  ''' </summary>
  Public Function GetCompiledType() As Type
    If _type Is Nothing Then
      Dim asm As Reflection.Assembly = Me.Assembly.Assembly
      _type = asm.GetType(Me.TypeName)
    End If
    Return _type
  End Function

  ''' <summary>
  ''' Gets the value of a method defined on the type 
  ''' </summary>
  ''' <param name="delegateType">The required delegate type for the return</param>
  ''' <param name="methodName">The name of the method in the type that will be invoked</param>
  Public Function GetDelegate(delegateType As Type, methodName As String) As [Delegate]
    ' The delegate's Invoke parameter types select the overload, so the method must take exactly
    ' those types. CreateDelegate with no target then needs the method to be static.
    Dim params As Reflection.ParameterInfo() = delegateType.GetMethod("Invoke").GetParameters
    Dim paramSignature As Type() = params.Select(Function(p) p.ParameterType).ToArray

    Dim method As Reflection.MethodInfo
    method = Me.GetCompiledType.GetMethod(methodName, paramSignature)

    If method Is Nothing Then
      Throw New MissingMethodException(String.Format("Method {0} was not found", methodName))
    End If
    Return [Delegate].CreateDelegate(delegateType, method)

  End Function

  ''' <summary>
  ''' Adds known assembly references from the specified domain to the set of references for compilation.
  ''' </summary>
  ''' <param name="appDomain"></param>
  Public Sub AddAssemblyReferences(appDomain As AppDomain)
    ' Adds only assemblies that have a file path, since references are passed to the compiler by
    ' path; dynamic and in-memory assemblies are skipped.
    Dim assemblies As Reflection.Assembly() = appDomain.GetAssemblies
    For Each asm In assemblies
      If Not asm.IsDynamic Then
        If Not String.IsNullOrEmpty(asm.Location) Then
          CompilationUnit.ReferencedAssemblies.Add(asm.Location)
        End If
      End If
    Next
  End Sub

  ''' <summary>
  ''' Returns the unit's own collection, so adding to it changes what the next Compile references.
  ''' </summary>
  ReadOnly Property ReferencedAssemblies As System.Collections.Specialized.StringCollection
    Get
      Return CompilationUnit.ReferencedAssemblies
    End Get
  End Property

  ''' <summary>
  ''' Adds known assembly references to tehe set of references for compilation.
  ''' </summary>
  Public Sub AddAssemblyReferences()
    Me.AddAssemblyReferences(AppDomain.CurrentDomain)
  End Sub

  ''' <summary>
  ''' Releases the compile unit after a successful compile; derived types clear their own CodeDOM
  ''' state as well.
  ''' </summary>
  Public Overridable Sub OnCompiled()
    CompilationUnit = Nothing
  End Sub
End Class
