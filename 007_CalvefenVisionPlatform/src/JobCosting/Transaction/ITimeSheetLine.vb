' Defines the contract for one timesheet line: hours, units, cost and charge figures, plus the ids
' that place the labour against a job, stage, cost centre, staff member, labour rate and type, and
' cost category. Seven of those ids have a matching read-only detail object, and ValidateNewLine
' gives callers one entry point to check a freshly added line.
Option Explicit On
Option Strict On

Imports Calvefen.Vision.Platform.Core

Namespace JobCosting.Transaction

    ''' <summary>
    ''' Builds on the core transaction line contract, so a timesheet line can be handled wherever
    ''' generic transaction lines are.
    ''' </summary>
    Public Interface ITimeSheetLine
        Inherits Calvefen.Vision.Platform.Core.Transaction.ITransactionLine

        ReadOnly Property Id As Integer
        ReadOnly Property LineNo As Integer

        Property Description As String
        Property QtyHours As Decimal
        ''' <summary>
        ''' Hours appear both as a Decimal and as text, and the interface sets no relation between
        ''' the two.
        ''' </summary>
        Property QtyHoursMinutes As String
        Property QtyUnits As Decimal
        Property Cost As Decimal
        Property Charge As Decimal
        Property UnitCost As Decimal
        Property UnitCharge As Decimal

        Property CostCentre As Integer
        Property Stage As Integer
        Property LabourRateId As Integer
        Property StaffId As Integer
        Property JobId As Integer
        Property StartDateTime As Date
        Property EndDateTime As Date
        Property TransactionDate As Date
        Property Reference As String
        Property LabourTypeId As Integer
        Property CostCategory As Integer
        ReadOnly Property AllowedBaseCostCategories As IEnumerable(Of Core.Enumerations.BaseCostCategory)
        Property Markup As Decimal
        ReadOnly Property JobCustomerId As Integer

        ReadOnly Property StaffDetails As StaffDetailInfo
        ReadOnly Property LabourRateDetails As LabourRateDetailInfo
        ReadOnly Property LabourTypeDetails As LabourTypeDetailInfo
        ReadOnly Property JobDetails As JobDetailInfo
        ReadOnly Property CostCentreDetails As CostCentreDetailInfo
        ReadOnly Property StageDetails As StageDetailInfo
        ReadOnly Property CostCategoryDetails As CostCategoryDetailInfo

        Sub ValidateNewLine()
    End Interface

End Namespace
