' Exports profit and loss data as one fixed-width ASCII file per store for a chosen financial
' period. Creating the root loads the store list and defaults the period from the system date. The
' period rule also fills YearMonthString, which later names the folders and files and appears in
' every record, so validation must have run before saving. Saving first purges aged files from the
' top of the output folder. It then updates each StoreExport child, which runs a stored procedure,
' writes that store's file and notifies the root, which raises a shared event.
Imports System.IO
Imports Csla
Imports Csla.Core
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.GeneralLedger

Namespace RENBEVIK

#Region " ProfitAndLossExport "

<Serializable()> _
Public NotInheritable Class ProfitAndLossExport
    Inherits CalvefenGeneralBusinessBase(Of ProfitAndLossExport)
    Public Overrides ReadOnly Property Id() As Integer
        Get
            ' Always reports 1, so every instance has the same identity value.
            Return 1
        End Get
    End Property

#Region " Properties "

    ''' <summary>
    ''' Filled once during creation and exposed read-only; children in this list drive the per-store
    ''' exports on save.
    ''' </summary>
    Private Shared ReadOnly _StoresProperty As PropertyInfo(Of StoreExportList) = RegisterProperty(Of StoreExportList)(Function(c) c.Stores)
    Public ReadOnly Property Stores() As StoreExportList
        Get
            Return GetProperty(_StoresProperty)
        End Get
    End Property
    Private Shared ReadOnly _PeriodIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.PeriodId)
    Public Property PeriodId() As Integer
        Get
            Return GetProperty(_PeriodIdProperty)
        End Get
        Set(value As Integer)
            SetProperty(_PeriodIdProperty, value)
        End Set
    End Property
    Private Shared ReadOnly _YearMonthStringProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.YearMonthString)
    ''' <summary>
    ''' Has no setter; ValidFinancialPeriod loads it when the period is found.
    ''' </summary>
    Public ReadOnly Property YearMonthString() As String
        Get
            Return GetProperty(_YearMonthStringProperty)
        End Get
    End Property

#End Region 'Properties

#Region " Events "

    ''' <summary>
    ''' Shared, so handlers receive saves from every export instance; the sender is the StoreExport
    ''' that was just written.
    ''' </summary>
    Public Shared Event ChildRecordSaved(sender As Object, e As EventArgs)
    Friend Sub OnChildRecordSaved(sender As Object)
        RaiseEvent ChildRecordSaved(sender, EventArgs.Empty)
    End Sub
#End Region 'Events

#Region " Validation Rules "

    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()
        ' Add any validation rules
        With ValidationRules
            ' Both rules are keyed to PeriodId, so the output path check re-runs only when
            ' PeriodId changes, not when the path setting changes.
            .AddRule(Of ProfitAndLossExport)(AddressOf ValidFinancialPeriod, ProfitAndLossExport._PeriodIdProperty)
            .AddRule(Of ProfitAndLossExport)(AddressOf ValidOutputPath, ProfitAndLossExport._PeriodIdProperty)
        End With
    End Sub
    Public Shared Function ValidFinancialPeriod(target As ProfitAndLossExport, e As RuleArgs) As Boolean

        Dim finperiods As FinancialPeriodLookupInfoList = FinancialPeriodLookupInfoList.GetList
        ' Fetches the period list on every run of the rule and fails when no period matches the
        ' Id.
        If Not finperiods.Any(Function(obj) obj.Id = target.PeriodId) Then
            e.Description = "This financial period does not exist."
            Return False
        Else
            ' Side effect of validation: an end date in March becomes the four-digit year followed
            ' by 03.
            target.LoadProperty(_YearMonthStringProperty, (finperiods.First(Function(obj) obj.Id = target.PeriodId).EndDate.ToString("yyyyMM")))
            Return True
        End If

    End Function
    Public Shared Function ValidOutputPath(target As ProfitAndLossExport, e As RuleArgs) As Boolean
        Dim result As Boolean = True
        ' Checks the shared cached defaults rather than any value held on this object.
        If Not DefaultInfo.GetCachedObject.OutputReportPathExists() Then
            e.Description = "This report output path does not exist."
            result = False
        End If
        Return result
    End Function

#End Region  'Validation Rules

#Region " Factory Methods "

    Private Sub New()
        'Do Not Allow Use Of the New Method

    End Sub
    Public Shared Function GetObject() As ProfitAndLossExport
        Return DataPortal.Create(Of ProfitAndLossExport)()
    End Function

#End Region 'Factory Methods

#Region " Custom Methods "

#End Region 'Custom Methods

#Region " Data Access "

    Protected Overrides Sub DataPortal_Create()
        LoadProperty(ProfitAndLossExport._StoresProperty, StoreExportList.GetList)
        ' The default period is the one GetPeriodId picks for the user's current system date.
        Me.LoadProperty(ProfitAndLossExport._PeriodIdProperty, FinancialPeriodLookupInfoList.GetList().GetPeriodId(UserDefaultManager.GetManager.CM.SystemDate))
        MyBase.DataPortal_Create()
    End Sub
    Protected Overrides Sub DataPortal_Insert()
        DoInsertUpdate()
    End Sub
    Protected Overrides Sub DataPortal_Update()
        DoInsertUpdate()
    End Sub
#Region " DoInsertUpdate "
    Private Sub DoInsertUpdate()
        ' Only top-level files are scanned, so exports in the per-period subfolders are left
        ' alone. Whole days are compared: with a setting of 30, a file 30 days and 23 hours old is
        ' kept and a 31-day-old file is deleted.
        For Each item As FileInfo In New DirectoryInfo(DefaultInfo.GetCachedObject.OutputReportPath).GetFiles
            If (Now - item.LastWriteTime).Days > DefaultInfo.GetCachedObject.ArchiveProcessedFilesOlderThanDays Then
                item.Delete()
            End If
        Next
        ' The platform connection is held open while every child's Child_Insert or Child_Update
        ' runs.
        Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            FieldManager.UpdateChildren(Me)
        End Using
    End Sub
#End Region '

#End Region 'Data Access

End Class
#End Region


#Region " StoreExport "

<Serializable()> _
Public Class StoreExport
    Inherits CalvefenGeneralBusinessBase(Of StoreExport)
    ''' <summary>
    ''' Gives Nothing when the export is not inside a StoreExportList, which the completion handler
    ''' allows for.
    ''' </summary>
    Private ReadOnly Property RootParent As ProfitAndLossExport
        Get
            Return TryCast(Parent, StoreExportList)?.RootParent
        End Get
    End Property
    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Private Shared ReadOnly _StoreNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.StoreNumber)
    Public ReadOnly Property StoreNumber() As String
        Get
            Return GetProperty(_StoreNumberProperty)
        End Get
    End Property
    Private Shared ReadOnly _LicenseeNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LicenseeNumber)
    Public ReadOnly Property LicenseeNumber() As String
        Get
            Return GetProperty(_LicenseeNumberProperty)
        End Get
    End Property
    Private Sub New()
        ' require use of factory method
    End Sub
    Friend Shared Function GetObject(edr As ExtendedSafeDataReader) As StoreExport
        Return DataPortal.CreateChild(Of StoreExport)(edr)
    End Function
    ''' <summary>
    ''' Reads the reader's current row; the store map Id becomes this child's Id and the stored
    ''' procedure parameter.
    ''' </summary>
    Protected Sub Child_Create(edr As ExtendedSafeDataReader)
        With edr
            LoadProperty(StoreExport._IdProperty, .GetInteger("StoreMapId"))
            LoadProperty(StoreExport._StoreNumberProperty, .GetString("StoreNumber"))
            LoadProperty(StoreExport._LicenseeNumberProperty, .GetString("LicenseeNumber"))
        End With
        MyBase.Child_Create()
    End Sub
    Private Sub Child_Insert(parent As ProfitAndLossExport)
        DoInsertUpdate(parent)
    End Sub
    Private Sub Child_Update(parent As ProfitAndLossExport)
        DoInsertUpdate(parent)
    End Sub
    Private Sub Child_Delete(parent As ProfitAndLossExport)
        ' Any attempt to delete a child fails, so removing a store from the list cannot be saved.
        Throw New InvalidOperationException("Not allowed to delete records")
    End Sub
    ''' <summary>
    ''' Notifies only after updates, not inserts, and the null check allows a child with no root.
    ''' </summary>
    Protected Overrides Sub Child_OnDataPortalInvokeComplete(e As DataPortalEventArgs)
        If e.Operation = DataPortalOperations.Update Then
            Me.RootParent?.OnChildRecordSaved(Me)
        End If
    End Sub
    Private Sub DoInsertUpdate(parent As ProfitAndLossExport)
        ' The whole file is built in memory and written once the reader is closed.
        Dim file As New System.Text.StringBuilder
        Using cm As Csla.Data.ConnectionManager(Of System.Data.SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd As System.Data.SqlClient.SqlCommand = cm.Connection.CreateCommand
                With cmd
                    .CommandType = System.Data.CommandType.StoredProcedure
                    .CommandText = "[renbevik].[getStoreProfitAndLossExportData]"
                    .Parameters.AddWithValue("@StoreMapId", Me.Id)
                    .Parameters.AddWithValue("@PeriodId", parent.PeriodId)
                    Using edr As New ExtendedSafeDataReader(.ExecuteReader)
                        Do While edr.Read
                            ' Puts a line break before every record except the first, so the file
                            ' has no trailing newline.
                            If file.Length > 0 Then
                                file.AppendLine()
                            End If
                            ' No padding is applied here, so record width depends on the lengths
                            ' of the store and licensee numbers.
                            file.Append(String.Format("PLTRAN01{0}{1}{2}", Me.StoreNumber, Me.LicenseeNumber, parent.YearMonthString))
                            ' Zero-pads to seven digits: 42 becomes "0000042".
                            file.Append(String.Format("{0:0000000}", edr.GetInteger("ReportGroupSortOrder")))
                            ' Amounts are written in cents with a sign column: 1234.56 gives "
                            ' 00000123456", -5 gives "-00000000500" and zero takes the positive
                            ' section.
                            file.Append(String.Format("{0: 00000000000;-00000000000}", edr.GetDecimal("YTDAmount") * 100))
                            file.Append(String.Format("{0: 00000000000;-00000000000}", edr.GetDecimal("MTDAmount") * 100))
                        Loop
                    End Using
                End With
            End Using
        End Using
        ' Gives OutputReportPath, then a yyyyMM subfolder, then "PL-" store "-" yyyyMM ".ldi".
        Dim path As String = IO.Path.Combine(DefaultInfo.GetCachedObject.OutputReportPath, parent.YearMonthString, String.Format("PL-{0}-{1}.ldi", Me.StoreNumber, parent.YearMonthString))
        ' Creates the period folder on first use.
        If Not Directory.Exists(IO.Path.GetDirectoryName(path)) Then
            Directory.CreateDirectory(IO.Path.GetDirectoryName(path))
        End If
        ' Overwrites any earlier file for the same store and period; an empty result set writes an
        ' empty file, and ASCII encoding turns non-ASCII characters into question marks.
        System.IO.File.WriteAllText(IO.Path.Combine(DefaultInfo.GetCachedObject.OutputReportPath, parent.YearMonthString, String.Format("PL-{0}-{1}.ldi", Me.StoreNumber, parent.YearMonthString)), file.ToString, System.Text.Encoding.ASCII)
    End Sub
End Class

#End Region 'StoreExport


End Namespace
