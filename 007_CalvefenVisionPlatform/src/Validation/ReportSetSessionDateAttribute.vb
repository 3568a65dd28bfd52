' Marker attribute for properties that carries no data and no validation logic.
Namespace Validation

  <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)> _
  Public Class ReportSetSessionDateAttribute
    Inherits Attribute

  End Class


End Namespace
