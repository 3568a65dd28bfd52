' Describes one export template as a read-only name and Id pair for pick lists. It is filled
' either from a cm.ExportTemplate reader row or as a fixed placeholder entry with Id -1.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Export
Public Class ExportWizardTemplateInfo : Inherits CalvefenReadOnlyBase(Of ExportWizardTemplateInfo)

#Region " Visible Properties "

    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    Private Shared ReadOnly _NameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Name)
    Public ReadOnly Property Name() As String
        Get
            Return GetProperty(_NameProperty)
        End Get
    End Property

#End Region

#Region " Factory Methods "

    Private Sub New()
        ' force use of factory methods
    End Sub

    Public Shared Function GetObject() As ExportWizardTemplateInfo
        ' With no reader, FetchChild reaches the parameterless Child_Fetch and returns the
        ' placeholder entry.
        Return DataPortal.FetchChild(Of ExportWizardTemplateInfo)()
    End Function

    Public Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As ExportWizardTemplateInfo
        Return DataPortal.FetchChild(Of ExportWizardTemplateInfo)(edr)
    End Function

    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
        LoadProperty(_IdProperty, edr.GetInteger("ExportTemplateId"))
        ' The list shows a template by its Description column, exposed here as Name.
        LoadProperty(_NameProperty, edr.GetString("Description"))
    End Sub

    Private Sub Child_Fetch()
        ' The value -1 marks the placeholder, which stands for no saved template.
        LoadProperty(_IdProperty, -1)
        LoadProperty(_NameProperty, "[Required fields for importing new records.]")
    End Sub

#End Region

End Class
End Namespace
