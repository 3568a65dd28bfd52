' Represents one priority for lookups, combo boxes and checked lists, implementing ILookupInfo and
' Reporting.IComboCheckedList over the same Id, Code and Description. Instances come from
' Child_Fetch, using a reader row supplied by PriorityLookupInfoList, or from GetAllObject as a
' synthetic "All" entry. When a fetched priority is case-file active, Child_Fetch also runs a
' scalar query that fills CaseCategories with its case file category ids. Loading a list therefore
' issues one extra query for each such row.
Imports System
Imports System.ComponentModel.DataAnnotations
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Collections.Generic
Imports System.Linq

Namespace Common

    <Serializable()> _
    Public NotInheritable Class PriorityLookupInfo
        Inherits CalvefenReadOnlyBase(Of PriorityLookupInfo)
        Implements ILookupInfo, Reporting.IComboCheckedList

#Region " Business Methods "

        Private _Id As Integer
        Private _Code As String
        Private _Description As String
        Private _SortOrder As Integer
        Private _JobActive As Boolean
        Private _CaseFileActive As Boolean
        Private _ActivityActive As Boolean
        Private _ServiceActive As Boolean
        Private _ManufacturingActive As Boolean

#End Region

        ''' <summary>
        ''' One property satisfies both interfaces, so lookup code and reporting code see the same
        ''' key.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer Implements ILookupInfo.Id, Reporting.IComboCheckedList.Id
            Get
                Return _Id
            End Get
        End Property

        Public Overloads ReadOnly Property Code() As String Implements Reporting.IComboCheckedList.Code, ILookupInfo.Code
            Get
                Return _Code
            End Get
        End Property

        Public Overloads ReadOnly Property Description() As String Implements Reporting.IComboCheckedList.Description, ILookupInfo.Description
            Get
                Return _Description
            End Get
        End Property

        Public ReadOnly Property SortOrder As Integer
            Get
                Return _SortOrder
            End Get
        End Property

        Public ReadOnly Property JobActive As Boolean
            Get
                Return _JobActive
            End Get
        End Property

        Public ReadOnly Property CaseFileActive() As Boolean
            Get
                Return _CaseFileActive
            End Get
        End Property

        Public ReadOnly Property ActivityActive() As Boolean
            Get
                Return _ActivityActive
            End Get
        End Property

        ''' <summary>
        ''' Active, as the checked-list interface sees it, returns the ServiceActive column value;
        ''' this class has no separate Active field.
        ''' </summary>
        Public ReadOnly Property Active() As Boolean Implements Reporting.IComboCheckedList.Active
            Get
                Return _ServiceActive
            End Get
        End Property

        Public ReadOnly Property ManufacturingActive() As Boolean
            Get
                Return _ManufacturingActive
            End Get
        End Property

        ''' <summary>
        ''' Starts as an empty list and is replaced only for case-file-active rows. It is never
        ''' Nothing after construction or fetch.
        ''' </summary>
        Private _CaseCategories As New List(Of Integer)


        Public ReadOnly Property CaseCategories As List(Of Integer)
            Get
                Return _CaseCategories
            End Get
        End Property

#Region " Constructor "

        Private Sub New()
            ' require use of factory methods
        End Sub

#End Region

#Region " Data Access "

        Friend Shared Function GetObject(dr As ExtendedSafeDataReader) As PriorityLookupInfo
            Return DataPortal.FetchChild(Of PriorityLookupInfo)(dr)
        End Function

        ''' <summary>
        ''' Builds an unfetched entry with Id -1 and code "0" standing for all priorities. Only
        ''' JobActive is True; the other flags are False, SortOrder is 0 and CaseCategories is
        ''' empty.
        ''' </summary>
        Public Shared Function GetAllObject() As PriorityLookupInfo
            Return New PriorityLookupInfo(-1, "0", "All Priority Codes", True)
        End Function

        ''' <summary>
        ''' Used only by GetAllObject. Fields not set here keep their defaults.
        ''' </summary>
        Private Sub New(Id As Integer, code As String, description As String, Optional JobActive As Boolean = False)
            _Id = Id
            _Code = code
            _Description = description
            _JobActive = JobActive
        End Sub

        Private Sub Child_Fetch(dr As ExtendedSafeDataReader)

            With dr
                _Id = .GetInteger("PriorityId")
                _Code = .GetString("Code")
                _Description = .GetString("Description")
                _JobActive = .GetBoolean("JobActive")
                _CaseFileActive = .GetBoolean("CaseFileActive")
                _ActivityActive = .GetBoolean("ActivityActive")
                _ServiceActive = .GetBoolean("ServiceActive")
                _ManufacturingActive = .GetBoolean("ManufacturingActive")
                ' SortOrder is read only by this lookup class; PriorityInfo ignores that column.
                _SortOrder = .GetInteger("SortOrder")
            End With

            ' Categories are loaded only for case-file-active priorities, which is also the only
            ' case in which the query's fallback branch for unlinked categories can match. Other
            ' priorities keep the empty list.
            If _CaseFileActive = True Then
                ' Uses the same query as PriorityDetailInfo.CaseFileCategories: the explicit links
                ' for this priority plus every unlinked category. The ids are joined as, for
                ' example, "3,7,12" and parsed to {3, 7, 12}. A Nothing scalar skips parsing
                ' through the ?. operator.
                _CaseCategories = ScalarCommand.Execute(Of String)(String.Format("SELECT STUFF((SELECT DISTINCT ',' + CONVERT(NVARCHAR(10), CasefileCategoryId) FROM (SELECT CasefileCategoryId, PriorityId FROM [crm].[CasefileCategoryPriority] CCS
                                                                  UNION ALL
                                                                  SELECT CasefileCategoryId, PriorityId
                                                                  FROM [cm].[Priority] S
																		                              CROSS APPLY [crm].[CasefileCategory] CFC
                                                                  WHERE S.CaseFileActive = 1 AND 
                                                                  CasefileCategoryId NOT IN (SELECT CasefileCategoryId FROM [crm].[CasefileCategoryPriority])) TBL WHERE PriorityId = {0} FOR XML PATH('')),1,1,'')", Id))?.Split(Convert.ToChar(",")).ToList().ConvertAll(Function(obj) Convert.ToInt32(obj)).ToList()

                If _CaseCategories Is Nothing Then
                    _CaseCategories = New List(Of Integer)
                End If

            End If

        End Sub


#End Region

    End Class

End Namespace
