Option Strict On
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Constants
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation
Imports Csla

Namespace BusinessActivity.Transaction
  ''' <summary>
  ''' Child list of taxable payment lines, read for a date range and a set of tax codes.
  ''' </summary>
  <Serializable()> _
  Public Class TaxablePaymentsLineList
    Inherits CalvefenBusinessListBase(Of TaxablePaymentsLineList, TaxablePaymentsLine)

#Region "Constructors"
    Private Sub New()
      ' require use of factory 
    End Sub
#End Region

#Region "Factory"
    ' Create an empty list
    Friend Shared Function NewList() As TaxablePaymentsLineList
      ' Creates an empty child list through the child data portal.
      Return DataPortal.CreateChild(Of TaxablePaymentsLineList)()
    End Function
    ''' <summary>
    ''' The tax code list string is passed unchanged to the procedure as a table parameter.
    ''' </summary>
    Public Shared Function GetList(ByVal StartDate As Date, ByVal EndDate As Date, ByVal TaxCodelist As String) As TaxablePaymentsLineList
      Return Csla.DataPortal.FetchChild(Of TaxablePaymentsLineList)(New TaxablePayamentsCriteria(StartDate, EndDate, TaxCodelist))
    End Function

#End Region

#Region "Criteria"
    ''' <summary>
    ''' Carries the three fetch arguments to Child_Fetch, with the tax code string stored under
    ''' TaxCodeId.
    ''' </summary>
    Private Class TaxablePayamentsCriteria
      Inherits CriteriaBase
      Public Sub New(ByVal StartDate As Date, ByVal EndDate As Date, ByVal TaxCodeList As String)
        _StartDate = StartDate
        _EndDate = EndDate
        _TaxCodeId = TaxCodeList
      End Sub

      Private _StartDate As Date
      Public ReadOnly Property StartDate() As Date
        Get
          Return _StartDate
        End Get
      End Property

      Private _EndDate As Date
      Public ReadOnly Property EndDate() As Date
        Get
          Return _EndDate
        End Get
      End Property

      Private _TaxCodeId As String
      Public ReadOnly Property TaxCodeId() As String
        Get
          Return _TaxCodeId
        End Get
      End Property

    End Class
#End Region

#Region "Data Access"

    ' Load the list
    Private Sub Child_Fetch(ByVal criteria As TaxablePayamentsCriteria)
      ' List change events are suppressed while rows are added and switched back on afterwards, so
      ' listeners do not get one event per row.
      Me.RaiseListChangedEvents = False

      Using ctx As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand()
          With cmd
            .CommandType = CommandType.StoredProcedure
            .CommandText = "[gl].[getTaxablePayments]"
            .Parameters.AddWithValue("@StartDate", criteria.StartDate)
            .Parameters.AddWithValue("@EndDate", criteria.EndDate)
            .Parameters.AddTableParameter("@TaxCodeId", criteria.TaxCodeId)
            ' Each row becomes one line through TaxablePaymentsLine.GetObject. An empty result
            ' leaves the list empty.
            Using edr As New Core.Data.ExtendedSafeDataReader(.ExecuteReader)
              Do While edr.Read
                Me.Add(TaxablePaymentsLine.GetObject(edr))
              Loop
            End Using
          End With
        End Using
      End Using
      Me.RaiseListChangedEvents = True
    End Sub

#End Region

  End Class
End Namespace
