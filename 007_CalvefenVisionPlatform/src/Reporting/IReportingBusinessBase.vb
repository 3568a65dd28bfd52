' Contract for an editable, savable reporting object that supplies report data, parameters and
' templates, and raises property changes and broken rules. Beyond the CSLA interfaces it inherits,
' it exposes permission flags and explicit state setters (MarkOld, MarkNew, MarkValid) so callers
' can put the object into a known state.
Option Strict On
Option Explicit On


Imports System.Reflection

Namespace Reporting

    Public Interface IReportingBusinessBase
        Inherits Csla.Core.ISavable
        Inherits Csla.Core.IEditableBusinessObject
        Inherits System.ComponentModel.INotifyPropertyChanged
        Inherits Core.IGetAllBrokenRules

#Region "  Properties  "

        ReadOnly Property Id() As Integer
        ReadOnly Property Name() As String
        ReadOnly Property Templates() As ReportTemplateList
        ReadOnly Property CanAddReport() As Boolean
        ReadOnly Property CanEditReport() As Boolean
        ReadOnly Property CanDeleteReport() As Boolean
        ReadOnly Property CanAccessReport() As Boolean
        ReadOnly Property IsSerialized() As Boolean

        ''' <summary>
        ''' Write-only, so callers push a source in but cannot read it back through this contract.
        ''' </summary>
        WriteOnly Property SourceList() As String

        Property SelectedTemplate() As Integer

#End Region

#Region "  Methods  "

        Function GetReportData() As DataSet

        Function GetParameters() As Dictionary(Of String, Object)

        Function GetPropertyFriendlyName(propertyInfo As PropertyInfo) As String

        Sub RunFetchRules()

        Sub MarkOld()
        Sub MarkNew()
        Sub MarkValid()

#End Region

    End Interface

End Namespace
