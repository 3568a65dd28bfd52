' Holds a read-only snapshot of one staff address of a given type, fetched as a CSLA child object.
' GetObject always goes to Child_Fetch, which loads the first matching row and sets IsValid. When
' no row matches, every property keeps its default and IsValid stays False. ToString lays the
' fields out as a multi-line address and collapses an all-blank address to an empty string.
Option Explicit On
Option Strict On
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Common

Namespace JobCosting
<Serializable()>
Public NotInheritable Class AddressDetailInfo
    Inherits CalvefenReadOnlyBase(Of AddressDetailInfo)

#Region " Business Methods "

    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    Private Shared ReadOnly _StreetProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Street)
    Public ReadOnly Property Street() As String
        Get
            Return GetProperty(_StreetProperty)
        End Get
    End Property

    Private Shared ReadOnly _SuburbProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Suburb)
    Public ReadOnly Property Suburb() As String
        Get
            Return GetProperty(_SuburbProperty)
        End Get
    End Property

    Private Shared ReadOnly _StateProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.State)
    Public ReadOnly Property State() As String
        Get
            Return GetProperty(_StateProperty)
        End Get
    End Property

    Private Shared ReadOnly _PostCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PostCode)
    Public ReadOnly Property PostCode() As String
        Get
            Return GetProperty(_PostCodeProperty)
        End Get
    End Property

    Private Shared ReadOnly _CountryProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Country)
    Public ReadOnly Property Country() As String
        Get
            Return GetProperty(_CountryProperty)
        End Get
    End Property

    Private Shared ReadOnly _AddressTypeProperty As PropertyInfo(Of AddressType) = RegisterProperty(Of AddressType)(Function(c) c.AddressType)
    Public ReadOnly Property AddressType() As AddressType
        Get
            Return GetProperty(_AddressTypeProperty)
        End Get
    End Property

    ''' <summary>
    ''' A plain field, not a registered property, set to True only when Child_Fetch reads a row;
    ''' callers can use it to tell a stored address from an empty one.
    ''' </summary>
    Private _isValid As Boolean = False
    Public ReadOnly Property IsValid As Boolean
        Get
            Return _isValid
        End Get
    End Property

#End Region

#Region " Overrides "

    ''' <summary>
    ''' Puts Street, Suburb, "State, PostCode" and Country on separate lines; for example, Street S,
    ''' Suburb B, State T, PostCode P and Country C give S, B, "T, P" and C on four lines. When
    ''' every field is empty or whitespace, only the comma is left after newlines are removed and
    ''' the text is trimmed, so the result becomes an empty string.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim s As String

        s = String.Format("{1}{0}{2}{0}{3}, {4}{0}{5}", vbNewLine, Street, Suburb, State, PostCode, Country)

        If s.Replace(vbNewLine, "").Trim = "," Then s = ""

        Return s
    End Function

#End Region

#Region " Constructors "

    Private Sub New()
        ' require use of factory method
    End Sub

#End Region

#Region " Data Access & Factory Methods "

    ''' <summary>
    ''' Unlike Address.GetObject there is no create path: any parentId, including zero or below,
    ''' runs the query.
    ''' </summary>
    Friend Shared Function GetObject(ByVal parentId As Integer, ByVal addressType As AddressType) As AddressDetailInfo
        Return DataPortal.FetchChild(Of AddressDetailInfo)(parentId, addressType)
    End Function

    ''' <summary>
    ''' Filters on staff Id and address type with parameters. Each comparison puts the parameter on
    ''' the left, which matches the same rows as the reverse order. Only the first row read is used,
    ''' and nothing is loaded if none is found.
    ''' </summary>
    Private Overloads Sub Child_Fetch(ByVal parentId As Integer, ByVal addressType As AddressType)

        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using command = ctx.Connection.CreateCommand
                command.CommandType = CommandType.Text
                command.CommandText = _
                    String.Format("SELECT * FROM {0} WHERE {1} = {2} AND {3} = {4}", _
                                    "[jc].[Address]", _
                                    "@ParentId", "StaffId", _
                                    "@AddressTypeId", "AddressTypeId")
                command.Parameters.AddWithValue("@ParentId", parentId)
                command.Parameters.AddWithValue("@AddressTypeId", addressType)
                Using dr = New ExtendedSafeDataReader(command.ExecuteReader)
                    With dr
                        If .Read Then
                            _isValid = True
                            LoadProperty(_IdProperty, .GetInteger("AddressId"))
                            LoadProperty(_AddressTypeProperty, addressType)
                            LoadProperty(_StreetProperty, .GetString("Street"))
                            LoadProperty(_SuburbProperty, .GetString("Suburb"))
                            LoadProperty(_StateProperty, .GetString("State"))
                            LoadProperty(_CountryProperty, .GetString("Country"))
                            LoadProperty(_PostCodeProperty, .GetString("PostCode"))
                        End If
                    End With
                End Using
            End Using
        End Using

    End Sub

#End Region

End Class
End Namespace
