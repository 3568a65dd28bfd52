' Holds a read-only snapshot of one broken CSLA validation rule, together with where it occurred.
' Callers in the same assembly use GetObject, which goes through the CSLA data portal to
' Child_Fetch. Child_Fetch copies the rule's property name, description and severity, plus the
' supplied level, line number and Id, into registered managed properties. After fetch, every
' property exposes only a getter.
Imports System.ComponentModel.DataAnnotations
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Extensions


Namespace Validation
    <Serializable()> _
    Public Class BrokenRuleInfo
        Inherits CalvefenReadOnlyBase(Of BrokenRuleInfo)
#Region " Properties "
        ''' <summary>
        ''' Overrides the base Id; it holds whatever Id the caller passed, which is 0 when the
        ''' optional argument is omitted.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _ObjectLevelProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ObjectLevel)
        Public ReadOnly Property ObjectLevel() As String
            Get
                Return GetProperty(_ObjectLevelProperty)
            End Get
        End Property

        ''' <summary>
        ''' Not stored as given: it is built from the numeric tree level and ObjectLevel (see
        ''' Child_Fetch).
        ''' </summary>
        Private Shared ReadOnly _TreeLevelProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TreeLevel)
        Public ReadOnly Property TreeLevel() As String
            Get
                Return GetProperty(_TreeLevelProperty)
            End Get
        End Property

        ''' <summary>
        ''' Nullable, so it stays Nothing when the caller has no line number to report.
        ''' </summary>
        Private Shared ReadOnly _LineNoProperty As PropertyInfo(Of System.Nullable(Of Integer)) = RegisterProperty(Of System.Nullable(Of Integer))(Function(c) c.LineNo)
        Public ReadOnly Property LineNo() As System.Nullable(Of Integer)
            Get
                Return GetProperty(_LineNoProperty)
            End Get
        End Property

        Private Shared ReadOnly _PropertyNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PropertyName)
        Public ReadOnly Property PropertyName() As String
            Get
                Return GetProperty(_PropertyNameProperty)
            End Get
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _SeverityProperty As PropertyInfo(Of RuleSeverity) = RegisterProperty(Of RuleSeverity)(Function(c) c.Severity)
        Public ReadOnly Property Severity() As RuleSeverity
            Get
                Return GetProperty(_SeverityProperty)
            End Get
        End Property


#End Region
#Region " Constructor / SharedGet "
        ''' <summary>
        ''' Private so that instances come only from GetObject through the data portal.
        ''' </summary>
        Private Sub New()

        End Sub
        ''' <summary>
        ''' Both optional arguments default to 0; their order must match the Child_Fetch signature,
        ''' since FetchChild passes them on positionally.
        ''' </summary>
        Friend Shared Function GetObject(ByVal level As String, ByVal lineNo As System.Nullable(Of Integer), ByVal rule As BrokenRule, Optional TreeLevel As Integer = 0, Optional ByVal Id As Integer = 0) As BrokenRuleInfo
            Return DataPortal.FetchChild(Of BrokenRuleInfo)(level, lineNo, rule, TreeLevel, Id)
        End Function
#End Region
#Region " Data Access "

        ''' <summary>
        ''' Invoked by the data portal with the arguments given to FetchChild; LoadProperty sets
        ''' values without running rules or authorization.
        ''' </summary>
        Private Sub Child_Fetch(ByVal level As String, ByVal lineNo As System.Nullable(Of Integer), ByVal rule As BrokenRule, ByVal TreeLevel As Integer, ByVal Id As Integer)
            LoadProperty(_IdProperty, Id)
            LoadProperty(_ObjectLevelProperty, level)
            LoadProperty(_LineNoProperty, lineNo)
            LoadProperty(_PropertyNameProperty, rule.[Property].ToFriendlyName())
            LoadProperty(_DescriptionProperty, rule.Description)
            LoadProperty(_SeverityProperty, rule.Severity)
            ' Must stay after the ObjectLevel load because it reads the ObjectLevel property; for
            ' example, TreeLevel 2 and level "Order" give "2-Order".
            LoadProperty(_TreeLevelProperty, String.Format("{0}-{1}", TreeLevel, ObjectLevel))
        End Sub

#End Region
    End Class
End Namespace
