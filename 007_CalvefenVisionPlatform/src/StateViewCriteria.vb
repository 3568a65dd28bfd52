' Immutable criteria object carrying a user number and a touch-mode flag, set once by the
' constructor and read back through read-only properties.
Option Strict On
Option Explicit On

Imports Csla

''' <summary>
''' Marked Serializable so it can be serialized along with the CSLA CriteriaBase it inherits.
''' </summary>
<Serializable()> Public NotInheritable Class StateViewCriteria : Inherits CriteriaBase
    Private _User As Integer
    Private _TouchMode As Boolean


    Public ReadOnly Property [User]() As Integer
        Get
            Return _User
        End Get
    End Property

    Public ReadOnly Property TouchMode As Boolean
        Get
            Return _TouchMode
        End Get
    End Property

    Public Sub New(ByVal [User] As Integer, ByVal TouchMode As Boolean)
        _User = User
        _TouchMode = TouchMode
    End Sub
End Class
