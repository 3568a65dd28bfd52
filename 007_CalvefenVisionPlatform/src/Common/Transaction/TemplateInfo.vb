' Read-only summary of one transaction template, built from a data reader row. GetObject hands the
' reader to DataPortal.FetchChild, which calls Child_Fetch to load the registered CSLA managed
' properties, and the getters return them through GetProperty. Total is the only derived value: it
' is assembled into a display string during the fetch, so callers never see the raw amount or its
' currency fields.
Imports System.ComponentModel
Imports System.Transactions
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Security

Namespace Common.Transaction
  <Serializable()>
  Public Class TemplateInfo
    Inherits CalvefenReadOnlyBase(Of TemplateInfo)


#Region " Business Methods "

    ''' <summary>
    ''' Each property is registered once per type through its lambda, and the PropertyInfo field is
    ''' the key used by both GetProperty and LoadProperty.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) =
               RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id As Integer
      Get
        Return GetProperty(_IdProperty)
      End Get
    End Property

    Private Shared ReadOnly _TemplateNumberProperty As PropertyInfo(Of String) =
            RegisterProperty(Of String)(Function(c) c.TemplateNumber)
    Public ReadOnly Property TemplateNumber As String
      Get
        Return GetProperty(_TemplateNumberProperty)
      End Get
    End Property

    Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) =
            RegisterProperty(Of String)(Function(c) c.Reference)
    Public ReadOnly Property Reference As String
      Get
        Return GetProperty(_ReferenceProperty)
      End Get
    End Property

    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) =
           RegisterProperty(Of String)(Function(c) c.Description)
    Public ReadOnly Property Description As String
      Get
        Return GetProperty(_DescriptionProperty)
      End Get
    End Property

    Private Shared ReadOnly _AccountProperty As PropertyInfo(Of String) =
       RegisterProperty(Of String)(Function(c) c.Account)
    Public ReadOnly Property Account As String
      Get
        Return GetProperty(_AccountProperty)
      End Get
    End Property

    ''' <summary>
    ''' Held as formatted text rather than a number, so it cannot be summed or compared numerically.
    ''' </summary>
    Private Shared ReadOnly _TotalProperty As PropertyInfo(Of String) =
        RegisterProperty(Of String)(Function(c) c.Total)
    Public ReadOnly Property Total As String
      Get
        Return GetProperty(_TotalProperty)
      End Get
    End Property

#End Region

#Region " Constructors "

    Private Sub New()

    End Sub
#End Region

#Region " Data Access "

    ''' <summary>
    ''' Public, unlike the Friend factory on TransactionTemplateInfo, so code outside the assembly
    ''' can also build one from a reader.
    ''' </summary>
    Public Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As TemplateInfo
      Return DataPortal.FetchChild(Of TemplateInfo)(edr)
    End Function

    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
      ' LoadProperty sets values without running the authorization or business rules that a
      ' property setter would trigger.
      LoadProperty(_IdProperty, edr.GetInteger("Id"))
      LoadProperty(_TemplateNumberProperty, edr.GetString("TemplateNumber"))
      LoadProperty(_DescriptionProperty, edr.GetString("Description"))
      LoadProperty(_ReferenceProperty, edr.GetString("Reference"))
      LoadProperty(_AccountProperty, edr.GetString("Account"))
      ' The currency symbol is prefixed to ForeignTotal, which is formatted with the row's
      ' Decimals as the precision under the current culture. For example, Symbol "$", ForeignTotal
      ' 1234.567 and Decimals 2 give "$1,234.57" under en-US.
      LoadProperty(_TotalProperty, $"{edr.GetString("Symbol")}{edr.GetDecimal("ForeignTotal").ToString($"n{edr.GetInteger("Decimals")}") }")
    End Sub

#End Region

  End Class
End Namespace
