' Read-only shape of an item in a checked combo list: id, code, description and active flag.
Option Strict On
Option Explicit On

Imports System

Namespace Reporting

    Public Interface IComboCheckedList

        ReadOnly Property Id() As Integer

        ReadOnly Property Code() As String

        ReadOnly Property [Description]() As String

        ReadOnly Property Active() As Boolean

    End Interface

End Namespace
