' Read-only financial year item built from one data reader row, exposing its year id and
' description through ILookupInfo. The Code member returns the description, so code and
' description are the same text. Instances are created only through GetObject, which runs
' Child_Fetch via the child data portal.
Imports Csla

Namespace GeneralLedger
<Serializable()>
Public NotInheritable Class FinancialYearLookupInfo
    Inherits Core.CalvefenReadOnlyBase(Of FinancialYearLookupInfo)
    Implements ILookupInfo

    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.Id)
    Public Overrides ReadOnly Property Id As Integer Implements ILookupInfo.Id
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property
    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Description)
    Public ReadOnly Property Description As String Implements ILookupInfo.Description
        Get
            Return GetProperty(_DescriptionProperty)
        End Get
    End Property

    ''' <summary>
    ''' This property is private but implements ILookupInfo.Code, so it can only be reached through
    ''' the interface.
    ''' </summary>
    Private ReadOnly Property cCode As String Implements ILookupInfo.Code
        Get
            Return Description
        End Get
    End Property
#Region "Synchronous Create/Update/Delete Methods"
    Private Sub New()
        '' Prevent direct creation
    End Sub
    Friend Shared Function GetObject(ByVal dr As Core.Data.ExtendedSafeDataReader) As FinancialYearLookupInfo
        ' FetchChild passes the reader to Child_Fetch below. The reader must already be positioned
        ' on a row.
        Return DataPortal.FetchChild(Of FinancialYearLookupInfo)(dr)
    End Function
    Private Sub Child_Fetch(ByVal dr As Core.Data.ExtendedSafeDataReader)
        With dr
            ' Id is filled from the YearId column.
            LoadProperty(_IdProperty, .GetInteger("YearId"))
            LoadProperty(_DescriptionProperty, .GetString("Description"))
        End With
    End Sub
End Class
#End Region

End Namespace
