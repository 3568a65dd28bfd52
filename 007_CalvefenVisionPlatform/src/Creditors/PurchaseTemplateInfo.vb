Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Creditors
''' <summary>
''' Serializable so the object can travel through the CSLA data portal.
''' </summary>
<Serializable()> _
  Public Class PurchaseTemplateInfo
  Inherits CalvefenReadOnlyBase(Of PurchaseTemplateInfo)

#Region " Properties & Methods "

    ''' <summary>
    ''' Values are set only by LoadProperty in Child_Fetch. There are no setters, so the object
    ''' cannot change after loading.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id() As Integer
      Get
        Return GetProperty(_IdProperty)
      End Get
    End Property

    Private Shared ReadOnly _TemplateNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TemplateNumber)
    Public ReadOnly Property TemplateNumber As String
      Get
        Return GetProperty(_TemplateNumberProperty)
      End Get
    End Property

    Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
    Public ReadOnly Property Reference As String
      Get
        Return GetProperty(_ReferenceProperty)
      End Get
    End Property

    Private Shared ReadOnly _SupplierProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Supplier)
    Public ReadOnly Property Supplier As Integer
      Get
        Return GetProperty(_SupplierProperty)
      End Get
    End Property

    Private Shared ReadOnly _SupplierCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SupplierCode)
    Public ReadOnly Property SupplierCode As String
      Get
        Return GetProperty(_SupplierCodeProperty)
      End Get
    End Property

    Private Shared ReadOnly _SupplierNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SupplierName)
    Public ReadOnly Property SupplierName As String
      Get
        Return GetProperty(_SupplierNameProperty)
      End Get
    End Property

    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
    Public ReadOnly Property Description As String
      Get
        Return GetProperty(_DescriptionProperty)
      End Get
    End Property

    Private Shared ReadOnly _IsActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsActive)
    Public ReadOnly Property IsActive As Boolean
      Get
        Return GetProperty(_IsActiveProperty)
      End Get
    End Property



    ''' <remarks>
    ''' For some mad reason I declared this to hold a customer. Hmmm... If I one day smarten up and know what I meant by this - I will change this comment? I can't for the life of me figure out why I did this
    ''' </remarks>
    Private Property _CustomerProperty As Object

#End Region 'End Properties & Methods

#Region " Constructors "

    Private Sub New()
      'OK I Get it now - We don't want to allow new objects to be created, but we have to have a parameterless constructor for csla to work.
    End Sub

#End Region 'End Constructors

#Region " Child Factory Methods "

    ''' <summary>
    ''' Gets a Creditors.PurchaseTemplateList Item object.
    ''' </summary>
    ''' <param name="edr">The data reader.</param>
    ''' <returns>A Creditors.PurchaseTemplate Item object.</returns>
    Public Shared Function GetObject(edr As ExtendedSafeDataReader) As PurchaseTemplateInfo
      ' Builds the item from the row the reader is on now. The caller must call Read first and
      ' must not advance the reader until this returns.
      Return DataPortal.FetchChild(Of PurchaseTemplateInfo)(New Object() {edr})
    End Function

    ''' <summary>
    ''' Populates a Creditors.PurchaseTemplateList Item object.
    ''' </summary>
    ''' <param name="edr">The data reader.</param>
    Private Sub Child_Fetch(edr As ExtendedSafeDataReader)
      ' Column names must match those selected by PurchaseTemplateInfoList. Code and Name come
      ' from a left-joined supplier, so a template with no matching supplier gives NULL for both.
      With edr
        LoadProperty(_IdProperty, .GetInteger("PurchaseTemplateId"))
        LoadProperty(_TemplateNumberProperty, .GetString("PurchaseTemplateNumber"))
        LoadProperty(_ReferenceProperty, .GetString("Reference"))
        ' This is the supplier id. SupplierCode and SupplierName hold the code and name loaded
        ' with it.
        LoadProperty(_SupplierProperty, .GetInteger("SupplierId"))
        LoadProperty(_SupplierCodeProperty, .GetString("Code"))
        LoadProperty(_SupplierNameProperty, .GetString("Name"))
        LoadProperty(_DescriptionProperty, .GetString("Description"))
        ' IsActive is loaded as stored. Inactive templates are not filtered out here or in the
        ' list query.
        LoadProperty(_IsActiveProperty, .GetBoolean("IsActive"))
      End With
    End Sub

#End Region 'End Child Factory Methods

  End Class
End Namespace
