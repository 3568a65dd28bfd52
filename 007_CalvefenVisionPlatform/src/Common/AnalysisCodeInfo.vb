' Holds one analysis code row as plain read-only fields, built by other code in the assembly from
' a data reader already positioned on a row. GetObject passes the reader to the data portal as a
' child fetch. Child_Fetch then copies the current row's columns without advancing the reader, so
' the caller controls iteration.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Common

  <Serializable()> _
  Public NotInheritable Class AnalysisCodeInfo
    Inherits CalvefenReadOnlyBase(Of AnalysisCodeInfo)

    Private _Id As Integer
    Public Overrides ReadOnly Property Id As Integer
      Get
        Return _Id
      End Get
    End Property

    Private _Code As String
    Public ReadOnly Property Code As String
      Get
        Return _Code
      End Get
    End Property

    Private _Description As String
    Public ReadOnly Property Description As String
      Get
        Return _Description
      End Get
    End Property

    Private _CustomersActive As Boolean
    Public ReadOnly Property CustomersActive As Boolean
      Get
        Return _CustomersActive
      End Get
    End Property

    Private _SuppliersActive As Boolean
    Public ReadOnly Property SuppliersActive As Boolean
      Get
        Return _SuppliersActive
      End Get
    End Property

    Private _AccountsActive As Boolean
    Public ReadOnly Property AccountsActive As Boolean
      Get
        Return _AccountsActive
      End Get
    End Property

    Private _FixedAssetsActive As Boolean
    Public ReadOnly Property FixedAssetsActive As Boolean
      Get
        Return _FixedAssetsActive
      End Get
    End Property

#Region "Factory Methods"

    Private Sub New()

    End Sub

    ''' <summary>
    ''' Declared Friend, so only code in this assembly can create instances; the reader must already
    ''' be on a valid row.
    ''' </summary>
    Friend Shared Function GetObject(dr As ExtendedSafeDataReader) As AnalysisCodeInfo
      Return DataPortal.FetchChild(Of AnalysisCodeInfo)(New Object() {dr})
    End Function

#End Region

#Region "Data Access"

    ''' <summary>
    ''' Reads the same columns as AnalysisCode's fetch, minus the audit columns, straight into the
    ''' backing fields.
    ''' </summary>
    Private Sub Child_Fetch(dr As ExtendedSafeDataReader)
      With dr
        Me._Id = .GetInteger("AnalysisCodeId")
        Me._Code = .GetString("Code")
        Me._Description = .GetString("Description")
        Me._CustomersActive = .GetBoolean("CustomersActive")
        Me._SuppliersActive = .GetBoolean("SuppliersActive")
        Me._AccountsActive = .GetBoolean("AccountsActive")
        Me._FixedAssetsActive = .GetBoolean("FixedAssetsActive")
      End With
    End Sub

#End Region

  End Class

End Namespace
