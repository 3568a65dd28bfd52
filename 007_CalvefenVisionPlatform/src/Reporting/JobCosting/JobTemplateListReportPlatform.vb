' Describes a job template as a report business object: an Id, a required Code and Description, an
' Active flag, five markup rates and a QuoteAppliesFor number. Each value is registered once as a
' shared CSLA PropertyInfo and is read or written through GetProperty and SetProperty. Changes
' therefore pass through the framework's field manager, dirty tracking and rules rather than plain
' fields. The class only carries values, bounded by the validation attributes on its properties,
' and runs no query itself.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Validation

Namespace Reporting.JobCosting

    <Serializable>
    Public Class JobTemplateListReportPlatform
        Inherits ReportingBusinessBase(Of JobTemplateListReportPlatform)

        ''' <summary>
        ''' RegisterProperty takes the property name from the lambda, so renaming Id keeps this
        ''' registration in step with it.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

        ''' <summary>
        ''' Exposes the registered value without a setter, so callers cannot change it through this
        ''' property.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)

        ''' <summary>
        ''' Code must be present and at most 25 characters long; Description below allows up to 50.
        ''' </summary>
        <Required>
        <StringLength(25)>
        Public Property Code As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
            Set(value As String)
                ' SetProperty, unlike assigning a field, raises change notification and re-runs
                ' the rules for Code.
                SetProperty(_CodeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)

        <Required>
        <StringLength(50)>
        Public Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)

        Public Property Active As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_ActiveProperty, value)
            End Set
        End Property

#Region "Mark Ups"

        ''' <summary>
        ''' The markup field names lack the Property suffix used above, but each still registers
        ''' under its public property name through the lambda.
        ''' </summary>
        Private Shared ReadOnly _LabourMarkUp As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.LabourMarkUp)

        ''' <summary>
        ''' Every markup rate carries the same 0 to 100 range, so 12.5 falls inside it while 150 or
        ''' -1 falls outside.
        ''' </summary>
        <Range(0.0, 100.0)>
        Public Property LabourMarkUp As Decimal
            Get
                Return GetProperty(_LabourMarkUp)
            End Get
            Set(value As Decimal)
                SetProperty(_LabourMarkUp, value)
            End Set
        End Property

        Private Shared ReadOnly _MaterialMarkUp As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.MaterialMarkUp)

        <Range(0.0, 100.0)>
        Public Property MaterialMarkUp As Decimal
            Get
                Return GetProperty(_MaterialMarkUp)
            End Get
            Set(value As Decimal)
                SetProperty(_MaterialMarkUp, value)
            End Set
        End Property

        Private Shared ReadOnly _PurchasesMarkUp As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.PurchasesMarkUp)

        <Range(0.0, 100.0)>
        Public Property PurchasesMarkUp As Decimal
            Get
                Return GetProperty(_PurchasesMarkUp)
            End Get
            Set(value As Decimal)
                SetProperty(_PurchasesMarkUp, value)
            End Set
        End Property

        Private Shared ReadOnly _SubContractMarkUp As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.SubContractMarkUp)

        <Range(0.0, 100.0)>
        Public Property SubContractMarkUp As Decimal
            Get
                Return GetProperty(_SubContractMarkUp)
            End Get
            Set(value As Decimal)
                SetProperty(_SubContractMarkUp, value)
            End Set
        End Property

        Private Shared ReadOnly _EquipmentMarkUp As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.EquipmentMarkUp)

        <Range(0.0, 100.0)>
        Public Property EquipmentMarkUp As Decimal
            Get
                Return GetProperty(_EquipmentMarkUp)
            End Get
            Set(value As Decimal)
                SetProperty(_EquipmentMarkUp, value)
            End Set
        End Property

#End Region

        ''' <summary>
        ''' A plain Integer with no range attribute, so any Integer value is accepted here.
        ''' </summary>
        Private Shared ReadOnly _QuoteAppliesFor As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.QuoteAppliesFor)

        Public Property QuoteAppliesFor As Integer
            Get
                Return GetProperty(_QuoteAppliesFor)
            End Get
            Set(value As Integer)
                SetProperty(_QuoteAppliesFor, value)
            End Set
        End Property

    End Class

End Namespace
