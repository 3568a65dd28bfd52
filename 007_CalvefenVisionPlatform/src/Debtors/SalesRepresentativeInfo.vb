' Holds a read-only summary of one sales representative, filled from one reader row by
' Child_Fetch: code, name, first telephone, email, commission method and active flag.
' SalesRepresentativeInfoList creates these objects while it walks its query results.
' CommissionMethodDesc turns the stored method number into a display name the first time it is
' read and keeps it for later reads.
Imports Csla.Data
Imports Csla
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Core.Data.ConnectionManager


Namespace Debtors


  <Serializable()> _
  Public NotInheritable Class SalesRepresentativeInfo
    Inherits CalvefenReadOnlyBase(Of SalesRepresentativeInfo)

#Region " Properties "

    ''' <summary>
    ''' The values live in plain fields rather than registered properties, so Child_Fetch is the
    ''' only place that sets them.
    ''' </summary>
    Private _Id As Integer
    Public Overrides ReadOnly Property Id() As Integer
      Get
        Return _Id
      End Get
    End Property

    Private _code As String
    Public ReadOnly Property Code() As String
      Get
        Return _code
      End Get
    End Property

    Private _name As String
    Public ReadOnly Property Name() As String
      Get
        Return _name
      End Get
    End Property

    Private _telephone1 As String
    Public ReadOnly Property Telephone1() As String
      Get
        Return _telephone1
      End Get
    End Property

    Private _email As String
    Public ReadOnly Property Email() As String
      Get
        Return _email
      End Get
    End Property

    Private _CommissionMethod As Integer
    Public ReadOnly Property CommissionMethod() As Integer
      Get
        Return _CommissionMethod
      End Get
    End Property

    Private _isActive As Boolean
    Public ReadOnly Property IsActive() As Boolean
      Get
        Return _isActive
      End Get
    End Property

    ''' <summary>
    ''' A single space marks that the description has not been worked out yet.
    ''' </summary>
    Private CommissionMethodDescTitle As String = " "
    ''' <summary>
    ''' The property is registered by name only, so GetProperty can check read access for
    ''' CommissionMethodDesc.
    ''' </summary>
    Private Shared ReadOnly _CommissionMethodDescProperty As PropertyInfo(Of String) = _
           RegisterProperty(Of String)(New PropertyInfo(Of String)("CommissionMethodDesc"))
    <Required()> _
    Public ReadOnly Property CommissionMethodDesc As String
      Get
        ' The name is worked out once. Only OnTurnOver maps to its own name; any other value,
        ' including 0 or an unknown number, shows the OnProfit name.
        If CommissionMethodDescTitle = " " Then
          If _CommissionMethod = Core.Enumerations.CommissionMethod.OnTurnOver Then
            CommissionMethodDescTitle = Core.Enumerations.CommissionMethod.OnTurnOver.ToString.ToFriendlyName
          Else
            CommissionMethodDescTitle = Core.Enumerations.CommissionMethod.OnProfit.ToString.ToFriendlyName()
          End If
        End If
        ' GetProperty returns the cached text through the registered property, so read
        ' authorization for CommissionMethodDesc still applies.
        Return GetProperty(_CommissionMethodDescProperty, CommissionMethodDescTitle)

      End Get
    End Property
#End Region


    Private Sub New()
      ' prevent direct creation
    End Sub

#Region " Factory Methods "
    Friend Shared Function GetObject(ByVal dr As Core.Data.ExtendedSafeDataReader) As SalesRepresentativeInfo
      Return DataPortal.FetchChild(Of SalesRepresentativeInfo)(dr)
    End Function
#End Region
#Region " Data Access - by SQLDataReader "


    ''' <summary>
    ''' These column names must match the SELECT list built in
    ''' SalesRepresentativeInfoList.DataPortal_Fetch.
    ''' </summary>
    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
      With edr
        _Id = .GetInteger("SalesRepresentativeId")
        _code = .GetString("Code")
        _name = .GetString("Name")
        _telephone1 = .GetString("Telephone1")
        _email = .GetString("Email")
        _CommissionMethod = .GetInteger("CommissionMethodId")
        _isActive = .GetBoolean("IsActive")
      End With
    End Sub

#End Region

  End Class
End Namespace
