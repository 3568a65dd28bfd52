' Represents one financial period as a read-only child, filled from a data reader row that the
' caller supplies through GetObject and Child_Fetch. GetYear resolves the period's year through
' FinancialYearLookupInfoList.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace GeneralLedger
<Serializable()>
Public NotInheritable Class FinancialPeriodLookupInfo
    Inherits CalvefenReadOnlyBase(Of FinancialPeriodLookupInfo)

#Region " Business Methods "

    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    Private Shared ReadOnly _YearIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.YearId)
    Public ReadOnly Property YearId() As Integer
        Get
            Return GetProperty(_YearIdProperty)
        End Get
    End Property

    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
    Public ReadOnly Property Description() As String
        Get
            Return GetProperty(_DescriptionProperty)
        End Get
    End Property

    Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.StartDate)
    Public ReadOnly Property StartDate() As Date
        Get
            Return GetProperty(_StartDateProperty)
        End Get
    End Property

    Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.EndDate)
    Public ReadOnly Property EndDate() As Date
        Get
            Return GetProperty(_EndDateProperty)
        End Get
    End Property

    ''' <summary>
    ''' Looks up YearId in the list returned by FinancialYearLookupInfoList.GetList on every call.
    ''' The result for an unknown YearId depends on that list's GetYear.
    ''' </summary>
    Public Function GetYear() As FinancialYearLookupInfo
        Return FinancialYearLookupInfoList.GetList.GetYear(YearId)
    End Function

#End Region


#Region " Constructors "

    ''' <summary>
    ''' Instances come only from DataPortal.FetchChild through GetObject.
    ''' </summary>
    Private Sub New()
        ' Prevent direct creation
    End Sub

#End Region

#Region " Data Access "

    ''' <summary>
    ''' The caller owns the reader, which must already be positioned on a period row.
    ''' </summary>
    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As FinancialPeriodLookupInfo
        Return DataPortal.FetchChild(Of FinancialPeriodLookupInfo)(dr)
    End Function

    Private Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)
        With dr
            LoadProperty(_IdProperty, .GetInteger("PeriodId"))
            LoadProperty(_YearIdProperty, .GetInteger("YearId"))
            LoadProperty(_StartDateProperty, .GetDateTime("StartDate"))
            LoadProperty(_EndDateProperty, .GetDateTime("EndDate"))
            ' Appends the year of EndDate to the stored description. This line must stay after the
            ' EndDate load, because EndDate reads the property set on the previous line.
            LoadProperty(_DescriptionProperty, String.Format("{0} {1}", .GetString("Description"), EndDate.Year))
        End With
    End Sub

#End Region


End Class
End Namespace
