' Holds CommonRules, which has only a private constructor and no members, so it cannot be
' instantiated. It also holds ReportParameterAttribute, which marks a report property with a
' parameter control type name, a category, an order, an optional display query and an optional
' lookup enum type or segment priority level. FilterIndex and FilterFormat are settable aliases
' over the same fields as Order and Query, so attribute usages can set either one as a named
' argument.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Common

Namespace Reporting.Validation

    Public Class CommonRules

#Region "Constructor"

        Private Sub New()
        End Sub

#End Region

    End Class

End Namespace

Namespace Reporting

    ''' <summary>
    ''' The attribute can be placed only on properties, and at most once per property.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)> _
    Public Class ReportParameterAttribute
        Inherits Attribute

        ''' <summary>
        ''' A composite format where {0} is the expression collected, {1} the table, {2} the column
        ''' tested and {3} the IN list contents. COALESCE turns the first NULL into an empty prefix,
        ''' so two matches A and B yield "A,B" with no leading comma.
        ''' </summary>
        Public Const STANDARD_QUERY_STRING As String = "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + {0} FROM {1} WHERE {2} IN ({3});SELECT @Output"

        Public Sub New()
            ' The defaults are no control type name, the Filtering category, order 1000 and no
            ' query.
            Me.New("", ParameterControlCategory.Filtering, 1000, "")
        End Sub

        Public Sub New(ByVal parameterControlTypeName As String, ByVal parameterControlCategory As ParameterControlCategory, _
           Optional ByVal order As Integer = 1000, Optional ByVal query As String = "")
            _parameterControlTypeName = parameterControlTypeName
            _parameterControlCategory = parameterControlCategory
            _order = order
            _query = query
        End Sub

        Public Sub New(ByVal parameterControlTypeName As String, ByVal parameterControlCategory As ParameterControlCategory, _
            ByVal lookupEnumerationType As System.Type, Optional ByVal order As Integer = 1000, _
            Optional ByVal query As String = "")
            _parameterControlTypeName = parameterControlTypeName
            _parameterControlCategory = parameterControlCategory
            ' Only this overload sets a lookup enum type; in every other case it stays Nothing.
            _lookupEnumerationType = lookupEnumerationType
            _order = order
            _query = query
        End Sub

        Public Sub New(ByVal parameterControlTypeName As String, ByVal parameterControlCategory As ParameterControlCategory, _
            ByVal segmentPriorityLevel As Global.Calvefen.Vision.Platform.GeneralLedger.Segment.SegmentPriorityLevel, Optional ByVal order As Integer = 1000, _
            Optional ByVal query As String = "")
            _parameterControlTypeName = parameterControlTypeName
            _parameterControlCategory = parameterControlCategory
            ' Only this overload sets the segment priority level; in every other case it keeps the
            ' enum's default value.
            _segmentPriorityLevel = segmentPriorityLevel
            _order = order
            _query = query
        End Sub

        Private _parameterControlTypeName As String

        Public ReadOnly Property ParameterControlTypeName() As String
            Get
                Return _parameterControlTypeName
            End Get
        End Property

        Private _parameterControlCategory As ParameterControlCategory

        Public ReadOnly Property ParameterControlCategory() As ParameterControlCategory
            Get
                Return _parameterControlCategory
            End Get
        End Property

        Private _lookupEnumerationType As System.Type = Nothing

        Public ReadOnly Property LookupEnumerationType() As System.Type
            Get
                Return _lookupEnumerationType
            End Get
        End Property

        Private _segmentPriorityLevel As Global.Calvefen.Vision.Platform.GeneralLedger.Segment.SegmentPriorityLevel

        Public ReadOnly Property SegmentPriorityLevel() As Global.Calvefen.Vision.Platform.GeneralLedger.Segment.SegmentPriorityLevel
            Get
                Return _segmentPriorityLevel
            End Get
        End Property

        ''' <summary>
        ''' Every constructor overwrites this 1000 initializer.
        ''' </summary>
        Private _order As Integer = 1000

        Public ReadOnly Property Order() As Integer
            Get
                Return _order
            End Get
        End Property

        Private _query As String = ""

        Public ReadOnly Property Query() As String
            Get
                Return _query
            End Get
        End Property

        ''' <summary>
        ''' Named-argument form of Order: the property's place within its category.
        ''' </summary>
        Public Property FilterIndex() As Integer
            Get
                Return _order
            End Get
            Set(ByVal value As Integer)
                ' Shares _order with Order, so setting FilterIndex also changes Order.
                _order = value
            End Set
        End Property

        ''' <summary>
        ''' Named-argument form of Query: the display query, {0} taking the selected ids.
        ''' </summary>
        Public Property FilterFormat() As String
            Get
                Return _query
            End Get
            Set(ByVal value As String)
                ' Shares _query with Query, so setting FilterFormat also changes Query.
                _query = value
            End Set
        End Property

        ''' <summary>
        ''' The name of the property the parameter's value comes from.
        ''' </summary>
        Public Property SourceProperty() As String

    End Class


End Namespace
