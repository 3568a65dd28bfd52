' Holds one sales stage as it appears within one sales process, as a read-only object filled from
' a single row of the query in SalesStageDetailInfoList. Its values sit in plain private fields
' that Child_Fetch sets once, rather than in registered CSLA properties. Description is built from
' the stage description and its probability.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace ContactManagement

  ''' <summary>
  ''' Represents a <see cref="SalesStage"/> for a specified sales process
  ''' </summary>
  <Serializable()>
  Public NotInheritable Class SalesStageDetailInfo
    Inherits CalvefenReadOnlyBase(Of SalesStageDetailInfo)

#Region " Properties "

    Private _Id As Integer
    ''' <summary>
    ''' Represents the id of the <see cref="SalesStage"/> item.
    ''' </summary>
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

    Private _Active As Boolean
    Public ReadOnly Property Active As Boolean
      Get
        Return _Active
      End Get
    End Property

    ''' <summary>
    ''' The list query supplies StageTypeId and sets it to 1 when the stage has no row for the
    ''' process.
    ''' </summary>
    Private _StageType As Calvefen.Vision.Platform.Core.Enumerations.StageType
    Public ReadOnly Property StageType As Calvefen.Vision.Platform.Core.Enumerations.StageType
      Get
        Return _StageType
      End Get
    End Property

    ''' <summary>
    ''' Holds the SalesProcessId column from the process-stage row joined in by the list query.
    ''' </summary>
    Private _SalesProcess As Integer
    Public ReadOnly Property SalesProcess As Integer
      Get
        Return _SalesProcess
      End Get
    End Property

    Private _Processable As Boolean
    Public ReadOnly Property Processable As Boolean
      Get
        Return _Processable
      End Get
    End Property

    Private _SortOrder As Integer
    Public ReadOnly Property SortOrder As Integer
      Get
        Return _SortOrder
      End Get
    End Property


    Private _Probability As Decimal
    Public ReadOnly Property Probability As Decimal
      Get
        Return _Probability
      End Get
    End Property

#End Region

#Region " Constructors & Factory "

    Private Sub New()
      ' Must use factory method
    End Sub

    ''' <summary>
    ''' Called by SalesStageDetailInfoList for each row; the reader must already be positioned on
    ''' that row.
    ''' </summary>
    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As SalesStageDetailInfo
      Return DataPortal.FetchChild(Of SalesStageDetailInfo)(dr)
    End Function

#End Region

#Region " Data Access "

    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
      With edr
        _Id = .GetInteger("SalesStageId")
        _Code = .GetString("Code")
        ' Description shows the probability after the text with two decimals and a percent sign.
        ' For example, a description of Qualified with a probability of 25 gives "Qualified
        ' 25.00%", with separators following the current culture.
        _Description = String.Format("{0} {1}%", .GetString("Description"), _
                                                 .GetDecimal("Probability").ToString("n2"))
        _Active = .GetBoolean("IsActive")
        _StageType = .GetEnum(Of StageType)("StageTypeId")
        _SalesProcess = .GetInteger("SalesProcessId")
        _Processable = .GetBoolean("Processable")
        _SortOrder = .GetInteger("SortOrder")
        ' Probability is also kept as the raw decimal, apart from its formatted copy in
        ' Description.
        _Probability = .GetDecimal("Probability")
      End With
    End Sub

#End Region

  End Class

End Namespace
