' Three required-value attributes with different ideas of what counts as empty. The general one
' rejects null and blank values that depend on the type. The report one rejects only null and
' empty strings. The segment one applies the report test only while the general ledger segment at
' its level is active.
Imports System.ComponentModel.DataAnnotations
Imports Csla.Core

Namespace Validation

  <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)> _
  Public Class RequiredAttribute
    Inherits Global.System.ComponentModel.DataAnnotations.RequiredAttribute

    ''' <summary>
    ''' Creates a new instance of this attribute.
    ''' Default value for the base class does not
    ''' fit with existing CSLA definition.
    ''' </summary>
    Public Sub New()
      MyBase.ErrorMessage = "A value is required"
    End Sub
    Public Overrides Function IsValid(value As Object) As Boolean
      Dim TestValue As Boolean
      ' Blank values for each type are undefined enum members, integer or decimal zero,
      ' Date.MinValue or Date.MaxValue, and strings that are null or only whitespace. Any Boolean
      ' passes, including False, and so does every other type.
      If value Is Nothing Then
        TestValue = False
      ElseIf TypeOf value Is [Enum] Then
        TestValue = [Enum].IsDefined(value.[GetType](), value)
      ElseIf TypeOf value Is Integer Then
        TestValue = CInt(value) <> 0
      ElseIf TypeOf value Is Date Then
        TestValue = CDate(value) <> Date.MinValue AndAlso CDate(value) <> Date.MaxValue
      ElseIf TypeOf value Is Boolean Then
        TestValue = True
      ElseIf TypeOf value Is Decimal Then
        TestValue = CDec(value) <> 0
      Else
        TestValue = Not (TypeOf value Is String AndAlso String.IsNullOrWhiteSpace(CStr(value)))
      End If

      Return TestValue
    End Function
  End Class


  <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)> _
  Public Class ReportRequiredAttribute
    Inherits System.ComponentModel.DataAnnotations.RequiredAttribute

    ''' <summary>
    ''' Indicates if the property is valid.
    ''' </summary>
    Public Overrides Function IsValid(ByVal value As Object) As Boolean
      If value Is Nothing Then
        Return False
      Else
        ' Strings of only whitespace pass here, unlike in the general check.
        If TypeOf value Is String AndAlso String.IsNullOrEmpty(CStr(value)) Then
          Return False
        Else
          Return True
        End If
      End If
    End Function

  End Class

  <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)> _
  Public Class ReportRequiredSegmentAttribute
    Inherits System.ComponentModel.DataAnnotations.RequiredAttribute

    Private ReadOnly Property SegmentLevel As GeneralLedger.Segment.SegmentPriorityLevel

    Public Sub New(SegmentLevel As GeneralLedger.Segment.SegmentPriorityLevel)
      ' Sets the auto-property's backing field directly, because the property is read-only.
      _SegmentLevel = SegmentLevel
    End Sub

    Public Overrides Function IsValid(ByVal value As Object) As Boolean
      ' The segment options list is fetched on every validation. When the segment is inactive, the
      ' value is accepted without being checked.
      Dim Segment = GeneralLedger.SegmentOptionInfoList.GetList().GetItem(_SegmentLevel)
      If Not Segment.Active Then
        Return True
      ElseIf value Is Nothing Then
        Return False
      Else
        If TypeOf value Is String AndAlso String.IsNullOrEmpty(CStr(value)) Then
          Return False
        Else
          Return True
        End If
      End If
    End Function

  End Class

End Namespace
