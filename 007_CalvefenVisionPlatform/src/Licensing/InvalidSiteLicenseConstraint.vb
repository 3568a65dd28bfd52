' Carries the details of a failed licence constraint, along with event arguments that hold a list
' of such failures. Each constraint's InvalidConstraintInfo builds one of these with its name, the
' licensed value and a type code.
Namespace Licensing

    Public Class InvalidSiteLicenseConstraint

        Private _Name As String
        ''' <summary>
        ''' Holds the licensed value as text: the domain, the server name, or the end date in
        ''' day-first form.
        ''' </summary>
        Private _Value As String
        Private _Type As InvalidSiteLicenseConstraintTypes

        Public ReadOnly Property Name() As String
            Get

                Return Me._Name

            End Get
        End Property

        Public ReadOnly Property Value() As String
            Get

                Return Me._Value

            End Get
        End Property

        Public ReadOnly Property Type() As InvalidSiteLicenseConstraintTypes
            Get

                Return Me._Type

            End Get
        End Property

        Public Sub New(ByVal Name As String, ByVal Value As String, ByVal Type As InvalidSiteLicenseConstraintTypes)

            Me._Name = Name
            Me._Value = Value
            Me._Type = Type

        End Sub

    End Class

    ''' <summary>
    ''' Type Arguments for InvalidSiteLicenseConstraintsEventArgs.
    ''' </summary>
    ''' 
    Public Class InvalidSiteLicenseConstraintsEventArgs
        Inherits EventArgs

#Region " Member Variables "

        Private _InvalidConstraintList As List(Of InvalidSiteLicenseConstraint)

#End Region

#Region " Public Properties "

        Public ReadOnly Property InvalidConstraintList() As List(Of InvalidSiteLicenseConstraint)
            Get

                Return Me._InvalidConstraintList

            End Get
        End Property

#End Region

#Region " Contructor "

        Public Sub New(ByVal InvalidConstraintList As List(Of InvalidSiteLicenseConstraint))

            ' Keeps the caller's list itself, so later changes to that list show through
            ' InvalidConstraintList.
            Me._InvalidConstraintList = InvalidConstraintList

        End Sub

#End Region

    End Class

End Namespace
