' Groups a report's parameter controls into sorting, filtering, options and templates.
Option Strict On
Option Explicit On


Namespace Reporting

    Public Enum ParameterControlCategory
        Sorting
        Filtering
        Options
        Templates
    End Enum

End Namespace
