' Loads a read-only snapshot of one tax code row, found either by its numeric id or by its code
' string, together with a flag that tells whether any tax box assignment refers to it. Both
' factory overloads end in the same DataPortal fetch keyed by the id. The string overload first
' resolves the code to an id with a scalar query. IsValid reports whether the fetch found a row,
' so callers should check it before relying on the other properties.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core

Namespace Common

  <Serializable()> _
  Public NotInheritable Class TaxCodeDetailInfo
    Inherits CalvefenReadOnlyBase(Of TaxCodeDetailInfo)

#Region " Business Methods "

    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id As Integer
      Get
        Return GetProperty(_IdProperty)
      End Get
    End Property

    Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
    Public ReadOnly Property Code As String
      Get
        Return GetProperty(_CodeProperty)
      End Get
    End Property

    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
    Public ReadOnly Property Description As String
      Get
        Return GetProperty(_DescriptionProperty)
      End Get
    End Property

    Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
    Public ReadOnly Property Active As Boolean
      Get
        Return GetProperty(_ActiveProperty)
      End Get
    End Property

    Private Shared ReadOnly _TaxRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.TaxRate)
    Public ReadOnly Property TaxRate As Decimal
      Get
        Return GetProperty(_TaxRateProperty)
      End Get
    End Property

    Private Shared ReadOnly _BaseTaxCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.BaseTaxCode)
    Public ReadOnly Property BaseTaxCode As Integer
      Get
        Return GetProperty(_BaseTaxCodeProperty)
      End Get
    End Property

    Private Shared ReadOnly _TaxBoxAssignmentExistsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.TaxBoxAssignmentExists)
    Public ReadOnly Property TaxBoxAssignmentExists As Boolean
      Get
        Return GetProperty(_TaxBoxAssignmentExistsProperty)
      End Get
    End Property

#End Region

#Region " Validation Rules "

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' This is a plain field rather than a registered property, and only DataPortal_Fetch sets it.
    ''' It stays False when no row matches the id, and then every property except Id keeps its
    ''' default.
    ''' </summary>
    Private _isValid As Boolean = False
    Public ReadOnly Property IsValid As Boolean
      Get
        Return _isValid
      End Get
    End Property

    Private Sub New()
    End Sub

    Public Shared Function GetObject(ByVal Id As Integer) As TaxCodeDetailInfo
      Return DataPortal.Fetch(Of TaxCodeDetailInfo)(New SingleCriteria(Of TaxCodeDetailInfo, Integer)(Id))
    End Function

    Public Shared Function GetObject(ByVal code As String) As TaxCodeDetailInfo
      Return GetObject(Core.Data.ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @Code", "TaxCodeId", "[cm].[TaxCode]", "Code"), "@Code", code).GetValueOrDefault(0))
    End Function

#End Region

#Region " Data Access "

    Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of TaxCodeDetailInfo, Integer))

      Using cm As Csla.Data.ConnectionManager(Of SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
        Using cmd As SqlCommand = cm.Connection.CreateCommand
          cmd.CommandType = CommandType.Text
          ' The EXISTS subquery and the outer WHERE both use @Id, so TaxBoxAssigned is 1 when at
          ' least one assignment row names this tax code. The CONVERT to BIT lets the reader take
          ' it with GetBoolean.
          cmd.CommandText = String.Format("SELECT *, CONVERT(BIT,IIF(EXISTS(SELECT NULL FROM {0} WHERE {1} = @Id), 1, 0)) AS TaxBoxAssigned FROM {2} WHERE {3} = @Id", "[ba].[TaxBoxAssignment]", "TaxCodeId", "[cm].[TaxCode]", "TaxCodeId")
          cmd.Parameters.AddWithValue("@Id", criteria.Value)

          ' Id is loaded from the criteria before reading, so an object whose row is missing still
          ' reports the id that was requested.
          LoadProperty(_IdProperty, criteria.Value)

          Using dr As New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
            With dr
              ' Only the first row is read, and any further rows are ignored.
              If .Read Then
                _isValid = True
                LoadProperty(_IdProperty, .GetInteger("TaxCodeId"))
                LoadProperty(_CodeProperty, .GetString("Code"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                LoadProperty(_TaxRateProperty, .GetDecimal("TaxRate"))
                LoadProperty(_BaseTaxCodeProperty, .GetInteger("BaseTaxCodeId"))
                LoadProperty(_TaxBoxAssignmentExistsProperty, .GetBoolean("TaxBoxAssigned"))
              End If
            End With
          End Using
        End Using
      End Using

    End Sub

#End Region


  End Class


End Namespace
