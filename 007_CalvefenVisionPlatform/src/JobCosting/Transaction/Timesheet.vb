' Defines the timesheet transaction: a header with a date range, references, notes and
' copy-previous flags that owns a list of TimesheetLine rows and is loaded, saved, posted and
' deleted through stored procedures in the jc schema. Ledger postings and validity checks are
' built by walking the lines, and header rules are re-run whenever a line or the line list
' changes. ImportTransactionLines turns a DataTable into new lines by resolving codes against
' lookup lists, keeping only rows that fail. FetchAndClone and CloneAsNew turn an existing
' document into a fresh unsaved copy with a new number and today's dates. DoProcess marks every
' line dirty and saves with IsPosted set, so a posted save rewrites the whole document.
Imports System.Linq.Expressions
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Licensing
Imports Calvefen.Vision.Platform.Validation.CommonRules
Imports Calvefen.Vision.Platform.Validation

Namespace JobCosting.Transaction
	<Serializable()>
	Public NotInheritable Class Timesheet
		Inherits CalvefenTransactionBase(Of Timesheet, TimesheetLineList, TimesheetLine)
		Implements ITimesheetTransaction, Calvefen.Vision.Platform.Core.ICloneAsNew

#Region " Class Level Declarations "

#Region "Import Class"
		Private Class ImportFormat
		End Class

#End Region

#End Region

#Region " Business Methods "

#Region " Properties "

		''' <summary>
		''' Each PropertyInfo is the backing store for the public property named in its lambda;
		''' GetProperty, SetProperty and LoadProperty all go through these fields.
		''' </summary>
		Private Shared ReadOnly _CopyPreviousLinesAccountProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CopyPreviousLinesAccount)
		Private Shared ReadOnly _CopyPreviousLinesDateProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CopyPreviousLinesDate)
		Private Shared ReadOnly _CopyPreviousLinesReferenceProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CopyPreviousLinesReference)
		Private Shared ReadOnly _CopyPreviousLinesTechnicianProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CopyPreviousLinesTechnician)
		''' <summary>
		''' The DateFrom and DateTo fields back StartDate and EndDate, matching the DateFrom and
		''' DateTo columns read in DataPortal_Fetch and the parameters sent in DoInsertUpdate.
		''' </summary>
		Private Shared ReadOnly _DateFromProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.StartDate)
		Private Shared ReadOnly _DateToProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.EndDate)
		Private Shared ReadOnly _DefaultReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.DefaultReference)
		Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
		Private Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)
		Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)

		Public Overrides ReadOnly Property TransactionType() As Calvefen.Vision.Platform.Core.Enumerations.TransactionType
			Get
				Return Calvefen.Vision.Platform.Core.Enumerations.TransactionType.Timesheet
			End Get
		End Property

		''' <summary>
		''' Stays 0 on a new document until DoInsertUpdate loads the key returned by the merge
		''' procedure.
		''' </summary>
		Public Overrides ReadOnly Property Id() As Integer
			Get
				Return GetProperty(_IdProperty)
			End Get
		End Property

		Public Property Notes() As String Implements ITimesheetTransaction.Notes
			Get
				Return GetProperty(_NotesProperty)
			End Get
			Set(ByVal Value As String)
				SetProperty(_NotesProperty, Value)
			End Set
		End Property

		Public Property Reference() As String Implements ITimesheetTransaction.Reference
			Get
				Return GetProperty(_ReferenceProperty)
			End Get
			Set(ByVal Value As String)
				SetProperty(_ReferenceProperty, Value)
			End Set
		End Property

		<Validation.Required()> _
		Public Property StartDate() As DateTime Implements ITimesheetTransaction.StartDate
			Get
				Return GetProperty(_DateFromProperty)
			End Get
			Set(ByVal Value As DateTime)
				' Drops the time part, so a value of 14:30 on a given day is stored as 00:00:00 of
				' that day.
				SetProperty(_DateFromProperty, New Date(Value.Year, Value.Month, Value.Day))
			End Set
		End Property

		<Validation.Required()> _
		Public Property EndDate() As DateTime Implements ITimesheetTransaction.EndDate
			Get
				Return GetProperty(_DateToProperty)
			End Get
			Set(ByVal Value As DateTime)
				' Stores the last second of the day, so a start and end on the same day cover that
				' whole day; 08:00 on a day becomes 23:59:59 of that day.
				SetProperty(_DateToProperty, New Date(Value.Year, Value.Month, Value.Day, 23, 59, 59))
			End Set
		End Property

		Public Property CopyPreviousLinesAccount() As Boolean Implements ITimesheetTransaction.CopyPreviousLinesAccount
			Get
				Return GetProperty(_CopyPreviousLinesAccountProperty)
			End Get
			Set(ByVal Value As Boolean)
				SetProperty(_CopyPreviousLinesAccountProperty, Value)
			End Set
		End Property

		Public Property CopyPreviousLinesTechnician() As Boolean Implements ITimesheetTransaction.CopyPreviousLinesTechnician
			Get
				Return GetProperty(_CopyPreviousLinesTechnicianProperty)
			End Get
			Set(ByVal Value As Boolean)
				SetProperty(_CopyPreviousLinesTechnicianProperty, Value)
			End Set
		End Property

		Public Property CopyPreviousLinesReference() As Boolean Implements ITimesheetTransaction.CopyPreviousLinesReference
			Get
				Return GetProperty(_CopyPreviousLinesReferenceProperty)
			End Get
			Set(ByVal Value As Boolean)
				SetProperty(_CopyPreviousLinesReferenceProperty, Value)
			End Set
		End Property


		Public Property CopyPreviousLinesDate() As Boolean Implements ITimesheetTransaction.CopyPreviousLinesDate
			Get
				Return GetProperty(_CopyPreviousLinesDateProperty)
			End Get
			Set(ByVal Value As Boolean)
				SetProperty(_CopyPreviousLinesDateProperty, Value)
			End Set
		End Property

		Public Property DefaultReference() As String Implements ITimesheetTransaction.DefaultReference
			Get
				Return GetProperty(_DefaultReferenceProperty)
			End Get
			Set(ByVal Value As String)
				SetProperty(_DefaultReferenceProperty, Value)
			End Set
		End Property

		''' <summary>
		''' Each line appends its own job-ledger postings to one shared list, so the result follows
		''' line order and a line may add none or several.
		''' </summary>
		Protected Overrides ReadOnly Property JobLedgerPostings() As System.Collections.Generic.IEnumerable(Of Calvefen.Vision.Platform.Core.Transaction.IPostJCTransactionLine)
			Get
				Dim postings As New List(Of IPostJCTransactionLine)
				Lines.ToList.ForEach(Sub(obj) obj.AddJobLedgerPostings(postings))
				Return postings
			End Get
		End Property

		''' <summary>
		''' Builds the service-ledger postings the same way as JobLedgerPostings, with each line
		''' adding its own entries to the shared list.
		''' </summary>
		Protected Overrides ReadOnly Property ServiceLedgerPostings() As System.Collections.Generic.IEnumerable(Of Calvefen.Vision.Platform.Core.Transaction.IPostSVTransactionLine)
			Get
				Dim postings As New List(Of IPostSVTransactionLine)
				Lines.ToList.ForEach(Sub(obj) obj.AddServiceLedgerPostings(postings))
				Return postings
			End Get
		End Property

		''' <summary>
		''' Returns a new list on each call, so a caller that changes it does not change later
		''' results.
		''' </summary>
		Public ReadOnly Property AllowedSourceDocuments() As System.Collections.Generic.List(Of Calvefen.Vision.Platform.Core.Enumerations.TransactionType)
			Get
				Return New List(Of Calvefen.Vision.Platform.Core.Enumerations.TransactionType) From {Calvefen.Vision.Platform.Core.Enumerations.TransactionType.Timesheet}
			End Get
		End Property

		Public ReadOnly Property AllowedSourceTransactionTypes() As System.Collections.Generic.List(Of Calvefen.Vision.Platform.Core.Enumerations.TransactionType) Implements ITimesheetTransaction.AllowedSourceTransactionTypes
			Get
				Return New List(Of Calvefen.Vision.Platform.Core.Enumerations.TransactionType) From {Calvefen.Vision.Platform.Core.Enumerations.TransactionType.Timesheet}
			End Get
		End Property

		''' <summary>
		''' Becomes True as soon as any line exists, which AddSourceDocument uses to decide whether
		''' header fields may still be copied.
		''' </summary>
		Private ReadOnly Property HasSourceDocument() As Boolean Implements ITimesheetTransaction.HasSourceDocument
			Get
				Return Lines.Count > 0
			End Get
		End Property

		''' <summary>
		''' Has no field of its own and reads and writes CopyPreviousLinesAccount, so the two always
		''' agree and only the account flag is saved.
		''' </summary>
		Public Property CopyPreviousLinesJob() As Boolean Implements ITimesheetTransaction.CopyPreviousLinesJob
			Get
				Return CopyPreviousLinesAccount
			End Get
			Set(ByVal value As Boolean)
				CopyPreviousLinesAccount = value
			End Set
		End Property


		''' <summary>
		''' Always reports HoursMinutes, and assigning a value has no effect.
		''' </summary>
		Public Property DataEntryMode() As TimeSheetEntryMode Implements ITimesheetTransaction.DataEntryMode
			Get
				Return TimeSheetEntryMode.HoursMinutes
			End Get
			Set(ByVal value As TimeSheetEntryMode)
				'Does not have this option.
			End Set
		End Property


#End Region

#Region "Methods"
		''' <summary>
		''' Header fields are copied only while the document has no lines, so the first source sets
		''' the header and any later source only appends lines. Each line field guarded by
		''' CanWriteProperty is copied only when the new line allows it, and ValidateNewLine runs
		''' once all the fields are set.
		''' </summary>
		Private Sub AddSourceDocument(source As ITimesheetTransaction)
			If Not HasSourceDocument Then
				If CType(source, Csla.Core.BusinessBase).CanWriteProperty("TransactionNumber") Then
					TransactionNumber = source.TransactionNumber
				End If
				Me.Reference = source.Reference
				Me.StartDate = source.StartDate
				Me.EndDate = source.EndDate
				Me.DefaultReference = source.DefaultReference
				Me.Notes = source.Notes
				Me.CopyPreviousLinesAccount = source.CopyPreviousLinesAccount
				Me.CopyPreviousLinesReference = source.CopyPreviousLinesReference
				Me.CopyPreviousLinesTechnician = source.CopyPreviousLinesTechnician
				Me.CopyPreviousLinesDate = source.CopyPreviousLinesDate
			End If

			For Each sourceLine As TimesheetLine In source.Lines
				' The list is cast to ITimesheetLineList so AddNew can take the source line's
				' account type, which fixes whether the new line is a job or service line.
				Dim newLine As TimesheetLine = CType(Me.Lines, ITimesheetLineList).AddNew(sourceLine.AccountType)
				With newLine
					.Description = sourceLine.Description
					.Notes = sourceLine.Notes
					.Account = sourceLine.Account
					.Staff = sourceLine.Staff
					.Reference = sourceLine.Reference
					.LabourType = sourceLine.LabourType
					.LabourRate = sourceLine.LabourRate
					If newLine.CanWriteProperty("QtyHours") Then
						.QtyHours = sourceLine.QtyHours
					End If
					If newLine.CanWriteProperty("QtyHoursMinutes") Then
						.QtyHoursMinutes = sourceLine.QtyHoursMinutes
					End If
					If newLine.CanWriteProperty("QtyUnits") Then
						.QtyUnits = sourceLine.QtyUnits
					End If
					If newLine.CanWriteProperty("StartDateTime") Then
						.StartDateTime = sourceLine.StartDateTime
					End If
					If newLine.CanWriteProperty("EndDateTime") Then
						.EndDateTime = sourceLine.EndDateTime
					End If
					If newLine.CanWriteProperty("UnitCost") Then
						.UnitCost = sourceLine.UnitCost
					End If
					If newLine.CanWriteProperty("UnitCharge") Then
						.UnitCharge = sourceLine.UnitCharge
					End If
					If newLine.CanWriteProperty("Cost") Then
						.Cost = sourceLine.Cost
					End If
					If newLine.CanWriteProperty("Charge") Then
						.Charge = sourceLine.Charge
					End If
					If newLine.CanWriteProperty("CostCentre") Then
						.CostCentre = sourceLine.CostCentre
					End If
					If newLine.CanWriteProperty("Stage") Then
						.Stage = sourceLine.Stage
					End If
					.ValidateNewLine()
				End With
			Next
		End Sub

		Public Overloads Sub AddSouceDocument(ByVal documents As System.Collections.Generic.List(Of Calvefen.Vision.Platform.Core.Transaction.TransactionFinderInfo)) Implements ITimesheetTransaction.AddSouceDocument
			Throw New NotImplementedException("AddSourceDocument not implemented for Time Sheets")
		End Sub


#End Region

#Region " Overrides "
		''' <summary>
		''' Re-checks the rules on the Lines property whenever the list itself or any line raises a
		''' change, so header validity follows line edits.
		''' </summary>
		Protected Overrides Sub OnChildChanged(ByVal e As Csla.Core.ChildChangedEventArgs)
			MyBase.OnChildChanged(e)

			If TypeOf e.ChildObject Is TimesheetLineList OrElse TypeOf e.ChildObject Is ITimeSheetLine Then
				CheckRules(Calvefen.Vision.Platform.Core.Transaction.CalvefenTransactionBase(Of Timesheet, Calvefen.Vision.Platform.JobCosting.Transaction.TimesheetLineList, Calvefen.Vision.Platform.JobCosting.Transaction.TimesheetLine)._LinesProperty)
			End If
		End Sub

		''' <summary>
		''' Base postings are added first and line postings after them, all into the same Postings
		''' list.
		''' </summary>
		Protected Overrides Sub AddGeneralLedgerPostings(ByVal AutoPostings As Calvefen.Vision.Platform.Core.Transaction.AutoPostingList, ByVal Postings As System.Collections.Generic.List(Of Calvefen.Vision.Platform.Core.Transaction.IPostGLTransactionLine))
			MyBase.AddGeneralLedgerPostings(AutoPostings, Postings)
			Lines.ToList.ForEach(Sub(obj) obj.AddGeneralLedgerPostings(AutoPostings, Postings))
		End Sub

		Public Overrides ReadOnly Property IsValid() As Boolean
			'Was necessary to override IsValid property in order to handle loading an existing document which had a field empty
			Get
				' Lines with Account 0 are skipped, which treats them as blank rows. A line with
				' an account fails when its rate, labour type or staff is 0 or less. A JC line
				' also fails with no cost category, but an SV line does not. Example: Account 12,
				' LabourRate 3, LabourType 2, Staff 5, CostCategory 0 is invalid as JC and valid
				' as SV.
				If Lines.Any(Function(obj) obj.Account > 0 AndAlso (obj.LabourRate <= 0 OrElse obj.LabourType <= 0 OrElse obj.Staff <= 0 _
																	 OrElse (obj.CostCategory <= 0 AndAlso obj.AccountType = TimesheetLineType.JC))) Then
					Return False
				End If
				Return MyBase.IsValid
			End Get
		End Property

		Public Overrides ReadOnly Property CanImportTransactionLines() As Boolean
			Get
				' AndAlso binds tighter than OrElse, so this reads as ((AllowWriteAfterProcess And
				' IsProcessed) Or Not IsProcessed) And CanWriteProperty("Lines"). A processed
				' document therefore accepts imports only when AllowWriteAfterProcess is set.
				Return (AllowWriteAfterProcess AndAlso IsProcessed OrElse Not IsProcessed) AndAlso CanWriteProperty("Lines")
			End Get
		End Property

		''' <summary>
		''' Returns an empty table whose columns name what ImportTransactionLines reads.
		''' AccountType, Account and Staff are the three columns ValidateDataTable requires.
		''' </summary>
		Public Overrides Function ImportTransactionLinesLayout() As System.Data.DataTable
			Dim dt As New DataTable
			With dt
				.Columns.Add("AccountType", GetType(String))
				.Columns.Add("Account", GetType(String))
				.Columns.Add("Staff", GetType(String))
				.Columns.Add("Description", GetType(String))
				.Columns.Add("Reference", GetType(String))
				.Columns.Add("Date", GetType(DateTime))
				.Columns.Add("LabourRate", GetType(String))
				.Columns.Add("LabourType", GetType(String))
				.Columns.Add("StartTime", GetType(DateTime))
				.Columns.Add("Qty", GetType(Decimal))
				.Columns.Add("Cost", GetType(Decimal))
				.Columns.Add("Charge", GetType(Decimal))
				.Columns.Add("Stage", GetType(String))
				.Columns.Add("CostCentre", GetType(String))
				.Columns.Add("CostCategory", GetType(String))
				.Columns.Add("Notes", GetType(String))
			End With
			Return dt
		End Function

		''' <summary>
		''' A column named Type is renamed to AccountType before the checks. Missing required
		''' columns are gathered into one comma list and the trailing comma is cut off, so a table
		''' without Account and Staff gives "Account,Staff". If the table already has both Type and
		''' AccountType, the rename throws because DataColumn names must be unique.
		''' </summary>
		Private Sub ValidateDataTable(ByVal lines As DataTable)
			Dim col As DataColumnCollection = lines.Columns
			Dim sMissing As String = ""
			If col.Contains("Type") Then col("Type").ColumnName = "AccountType"
			If Not col.Contains("AccountType") Then sMissing += "AccountType".ToString & ","
			If Not col.Contains("Account") Then sMissing += "Account".ToString & ","
			If Not col.Contains("Staff") Then sMissing += "Staff".ToString & ","
			If Not String.IsNullOrWhiteSpace(sMissing) Then
				Throw New Exception(String.Format("Error in import file.{0} The following required column(s) could not be found : {1}",
																					Environment.NewLine, sMissing.Substring(0, sMissing.Length - 1)))
			End If
		End Sub

		''' <summary>
		''' Does nothing unless CanImportTransactionLines allows it. Every lookup list is loaded
		''' once into a dictionary keyed by its upper-cased code, and the rows are then parsed one
		''' by one. When the import ends, the table holds only the rows that failed, each with its
		''' message in the added Error column.
		''' </summary>
		Public Overrides Sub ImportTransactionLines(ByVal transactionLines As System.Data.DataTable)
			If CanImportTransactionLines Then
				ValidateDataTable(transactionLines)

				Dim acc As JobLookupInfoList = JobLookupInfoList.GetList
				' ToDictionary throws if two entries share the same upper-cased code, which stops
				' the import before any row is read.
				Dim dicJC As Dictionary(Of String, Integer) = acc.ToDictionary(Of String, Integer)(Function(obj) obj.Code.ToUpper, Function(obj) obj.Id)

				Dim serviceRequestList As Service.ServiceRequestLookupInfoList = Service.ServiceRequestLookupInfoList.GetList
				' Service lines resolve their Account text against service request numbers instead
				' of job codes, which is why two account dictionaries are kept.
				Dim dicSV As Dictionary(Of String, Integer) = serviceRequestList.ToDictionary(Of String, Integer)(Function(obj) obj.ServiceRequestNumber.ToUpper, Function(obj) obj.Id)

				Dim staffList As StaffLookupInfoList = StaffLookupInfoList.GetList
				Dim dicS As Dictionary(Of String, Integer) = staffList.ToDictionary(Of String, Integer)(Function(obj) obj.Code.ToUpper, Function(obj) obj.Id)

				Dim lrt As LabourRateLookupInfoList = LabourRateLookupInfoList.GetList
				Dim dicLR As Dictionary(Of String, Integer) = lrt.ToDictionary(Of String, Integer)(Function(obj) obj.Code.ToUpper, Function(obj) obj.Id)

				Dim lrty As LabourTypeLookupInfoList = LabourTypeLookupInfoList.GetList
				Dim dicLT As Dictionary(Of String, Integer) = lrty.ToDictionary(Of String, Integer)(Function(obj) obj.Code.ToUpper, Function(obj) obj.Id)

				Dim stageList As StageLookupInfoList = StageLookupInfoList.GetList
				Dim dicST As Dictionary(Of String, Integer) = stageList.ToDictionary(Of String, Integer)(Function(obj) obj.Code.ToUpper, Function(obj) obj.Id)

				Dim ccr As CostCentreLookupInfoList = CostCentreLookupInfoList.GetList
				Dim dicCC As Dictionary(Of String, Integer) = ccr.ToDictionary(Of String, Integer)(Function(obj) obj.Code.ToUpper, Function(obj) obj.Id)

				Dim ccg As CostCategoryLookupInfoList = CostCategoryLookupInfoList.GetList
				Dim dicCT As Dictionary(Of String, Integer) = ccg.ToDictionary(Of String, Integer)(Function(obj) obj.Code.ToUpper, Function(obj) obj.Id)

				Dim errorColumn As New DataColumn("Error", GetType(String))
				' Adding Error to the caller's table lets failed rows be returned to the caller
				' with their messages.
				transactionLines.Columns.Add(errorColumn)
				' rowindex follows the current row's position in the shrinking table. A successful
				' row is removed, so the index stays the same; a failed row stays, so the index
				' moves on. Rows ok, fail, ok: the first row is removed at index 0, the failed row
				' gets its error at index 0 and the index becomes 1, and the third row is removed
				' at index 1.
				Dim rowindex As Integer = 0
				Dim isRaiseListChangedEvents = Lines.RaiseListChangedEvents
				Try
					' Change notifications are switched off while many lines are added and
					' removed; the Finally block restores them and raises one change for Lines.
					Lines.RaiseListChangedEvents = False
					Dim objLines As TimesheetLine = Nothing

					Using r As ExtendedSafeDataReader = New ExtendedSafeDataReader(transactionLines.CreateDataReader)
						While r.Read()
							' A new builder is made for each row, so errors never carry over
							' between rows, and every parse call appends to it.
							Dim sbError As New Text.StringBuilder : sbError.Clear()
							Try
								Dim sAccountType As String = ""
								Dim acType As TimesheetLineType? = r.ParseEnum(Of TimesheetLineType?)("AccountType", sbError, sAccountType, True, Nothing, "", "")
								Dim iAccount As Integer? : Dim sAccount As String = ""
								' With no parsed account type, no dictionary is chosen and
								' iAccount stays Nothing.
								If acType.HasValue Then
									Select Case acType.Value
										Case TimesheetLineType.JC
											iAccount = r.ParseInteger("Account", sbError, dicJC, sAccount, True, Nothing, "", "")
										Case TimesheetLineType.SV
											iAccount = r.ParseInteger("Account", sbError, dicSV, sAccount, True, Nothing, "", "")
									End Select
								End If
								Dim iStaff As Integer? = Nothing : Dim sStaff As String = ""
								iStaff = r.ParseInteger("Staff", sbError, dicS, sStaff, True, Nothing, "", "")

								Dim iLabourRate As Integer? = Nothing : Dim sLabourRate As String = ""
								iLabourRate = r.ParseInteger("LabourRate", sbError, dicLR, sLabourRate, False, Nothing, "", "")

								Dim iLabourType As Integer? = Nothing : Dim sLabourType As String = ""
								iLabourType = r.ParseInteger("LabourType", sbError, dicLT, sLabourType, False, Nothing, "", "")

								Dim dtDate As DateTime? = r.ParseDate("Date", sbError, False, Nothing, "", "")
								Dim dtStartTime As DateTime? = r.ParseDate("StartTime", sbError, False, Nothing, "", "")
								Dim dQty As Decimal? = r.ParseDecimal("Qty", sbError, False, Nothing, "", "")
								Dim dCost As Decimal? = r.ParseDecimal("Cost", sbError, False, Nothing, "", "")
								Dim dCharge As Decimal? = r.ParseDecimal("Charge", sbError, False, Nothing, "", "")
								Dim sStage As String = ""
								Dim iStage As Integer? = r.ParseInteger("Stage", sbError, dicST, sStage, False, Nothing, "", "")
								Dim sCostCentre As String = ""
								Dim iCostCentre As Integer? = r.ParseInteger("CostCentre", sbError, dicCC, sCostCentre, False, Nothing, "", "")

								Dim sCostCategory As String = ""
								Dim iCostCategory As Integer? = r.ParseInteger("CostCategory", sbError, dicCT, sCostCategory, False, Nothing, "", "")
								Dim sRef As String = r.ParseString("Reference", sbError, False, Nothing, "", "")
								Dim sDesc As String = r.ParseString("Description", sbError, False, Nothing, "", "")
								Dim sNotes As String = r.ParseString("Notes", sbError, False, Nothing, "", "")

								' A line is created only when every column parsed cleanly.
								If sbError.Length <= 0 Then
									Try
										objLines = Nothing
										objLines = Lines.AddNew(acType.Value)

										' Each field is set only when CheckReadOnly returns True.
										' It also receives sbError, so any problem it records
										' makes the row fail below.
										If Commands.CommonCommands.CheckReadOnly(sbError, "AccountType", objLines, iAccount, sAccount, "") Then objLines.Account = iAccount.Value
										If Commands.CommonCommands.CheckReadOnly(sbError, "Staff", objLines, iStaff, sStaff, "") Then objLines.Staff = iStaff.Value
										If Commands.CommonCommands.CheckReadOnly(sbError, "LabourRate", objLines, iLabourRate, sLabourRate, "") Then objLines.LabourRate = iLabourRate.Value
										If Commands.CommonCommands.CheckReadOnly(sbError, "LabourType", objLines, iLabourType, sLabourType, "") Then objLines.LabourType = iLabourType.Value
										If Commands.CommonCommands.CheckReadOnly(sbError, "Date", objLines, dtDate, "", "") Then objLines.TransactionDate = dtDate.Value
										If Commands.CommonCommands.CheckReadOnly(sbError, "StartTime", objLines, dtStartTime, "", "") Then objLines.StartDateTime = dtStartTime.Value
										' The Qty column is written to QtyHours.
										If Commands.CommonCommands.CheckReadOnly(sbError, "Qty", objLines, dQty, "", "") Then objLines.QtyHours = dQty.Value
										If Commands.CommonCommands.CheckReadOnly(sbError, "Reference", objLines, sRef, "", "") Then objLines.Reference = sRef
										If Commands.CommonCommands.CheckReadOnly(sbError, "Description", objLines, sDesc, "", "") Then objLines.Description = sDesc
										If Commands.CommonCommands.CheckReadOnly(sbError, "Cost", objLines, dCost, "", "") Then objLines.Cost = dCost.Value
										If Commands.CommonCommands.CheckReadOnly(sbError, "Charge", objLines, dCharge, "", "") Then objLines.Charge = dCharge.Value
										If Commands.CommonCommands.CheckReadOnly(sbError, "Stage", objLines, iStage, sStage, "") Then objLines.Stage = iStage.Value
										If Commands.CommonCommands.CheckReadOnly(sbError, "CostCentre", objLines, iCostCentre, sCostCentre, "") Then objLines.CostCentre = iCostCentre.Value
										If Commands.CommonCommands.CheckReadOnly(sbError, "CostCategory", objLines, iCostCategory, sCostCategory, "") Then objLines.CostCategory = iCostCategory.Value
										If Commands.CommonCommands.CheckReadOnly(sbError, "Notes", objLines, sNotes, "", "") Then objLines.Notes = sNotes

										If sbError.Length = 0 Then
											transactionLines.Rows.RemoveAt(rowindex)
										Else
											' A line with any recorded error is removed, so a
											' failing row never leaves a partial line behind.
											Lines.Remove(objLines)
										End If
									Catch ex As Exception
										' If an assignment throws, the half-built line is removed
										' and the exception text becomes the row's error.
										If objLines IsNot Nothing Then Lines.Remove(objLines)
										sbError.AppendLine(ex.Message)
									End Try
								End If
							Catch ex As Exception
								sbError.AppendLine(ex.Message)
							End Try
							If sbError.Length > 0 Then
								transactionLines.Rows(rowindex).Item(errorColumn) = sbError.ToString
								rowindex += 1
							End If
						End While
					End Using
				Finally
					Lines.RaiseListChangedEvents = isRaiseListChangedEvents
					' Raising the Lines change here runs the rules and bindings once for the whole
					' import rather than once per row.
					PropertyHasChanged(Calvefen.Vision.Platform.Core.Transaction.CalvefenTransactionBase(Of Timesheet, Calvefen.Vision.Platform.JobCosting.Transaction.TimesheetLineList, Calvefen.Vision.Platform.JobCosting.Transaction.TimesheetLine)._LinesProperty.Name)
				End Try

				' Commits the edit level after the import, so the imported lines become part of
				' the current edit.
				MyBase.ApplyEdit()
			End If

		End Sub

		''' <summary>
		''' Removes every line with Account 0, which are the rows IsValid ignores. Notifications are
		''' paused during removal and one Lines change is raised afterward. ToList takes a copy
		''' first so the list is not changed while it is being enumerated.
		''' </summary>
		Public Overrides Sub ClearNewLines()
			Dim isRaiseListChangedEvents = Lines.RaiseListChangedEvents
			Try
				Lines.RaiseListChangedEvents = False
				Lines.Where(Function(obj) obj.Account = 0).ToList.ForEach(Function(obj) Lines.Remove(obj))
			Finally
				Lines.RaiseListChangedEvents = isRaiseListChangedEvents
				PropertyHasChanged(Calvefen.Vision.Platform.Core.Transaction.CalvefenTransactionBase(Of Timesheet, Calvefen.Vision.Platform.JobCosting.Transaction.TimesheetLineList, Calvefen.Vision.Platform.JobCosting.Transaction.TimesheetLine)._LinesProperty.Name)
			End Try
		End Sub

		''' <summary>
		''' Rules run in OnUpdate mode first. Every line is then marked dirty so UpdateChildren
		''' writes all of them along with the posted header. DoInsertUpdate(True) then saves with
		''' IsPosted set and the batch and sequence numbers.
		''' </summary>
		Protected Overrides Sub DoProcess()
			CheckRules(ValidationRuleState.OnUpdate)
			Me.Lines.ToList.ConvertAll(Of ITransactionLine)(Function(obj) obj).ForEach(Sub(obj) If Not obj.IsDirty Then obj.MarkAsDirty())
			Me.DoInsertUpdate(True)
		End Sub

		Protected Overrides ReadOnly Property TransactionDatesToCheck() As System.Collections.Generic.IEnumerable(Of DateTime)
			Get
				' Gives each distinct line date once, so many lines on one day produce a single
				' date to check.
				Return Lines.Select(Function(p) p.TransactionDate).Distinct.Select(Function(p) p)
			End Get
		End Property

		Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
			Return MyBase.CanWriteProperty(propertyName)
		End Function

		''' <summary>
		''' Adding needs both the user's add permission and a license for either the job ledger or
		''' the service module; CanEdit, CanDelete and CanAccess follow the same pattern.
		''' </summary>
		Public Shared Function CanAdd() As Boolean
			Return Principal.CurrentPrincipal.CanAddObject(GetType(Transaction.Timesheet).FullName) _
					AndAlso (LicenseRights.ModuleRights.HasJobLedgerMaintenance OrElse LicenseRights.ModuleRights.HasServiceModule)
		End Function

		Public Shared Function CanEdit() As Boolean
			Return Principal.CurrentPrincipal.CanEditObject(GetType(Transaction.Timesheet).FullName) _
					AndAlso (LicenseRights.ModuleRights.HasJobLedgerMaintenance OrElse LicenseRights.ModuleRights.HasServiceModule)
		End Function

		Public Shared Function CanDelete() As Boolean
			Return Principal.CurrentPrincipal.CanDeleteObject(GetType(Transaction.Timesheet).FullName) _
					AndAlso (LicenseRights.ModuleRights.HasJobLedgerMaintenance OrElse LicenseRights.ModuleRights.HasServiceModule)
		End Function

		Public Shared Function CanAccess() As Boolean
			Return Principal.CurrentPrincipal.CanAccessObject(GetType(Transaction.Timesheet).FullName) _
					AndAlso (LicenseRights.ModuleRights.HasJobLedgerMaintenance OrElse LicenseRights.ModuleRights.HasServiceModule)
		End Function

		Public Shared Function CanView() As Boolean
			'This method determines if the current user has the
			'appropriate rights to view the object so that the
			'appropriate menu and toolbar items can be enabled
			Return CanAdd() OrElse CanEdit() OrElse CanAccess()
		End Function

#End Region

#Region "Validation Rules"

		''' <summary>
		''' Registers a uniqueness rule for TimeSheetNumber in [jc].[TimeSheet], using TimeSheetId
		''' to identify the current row, and attaches the date check to StartDate.
		''' </summary>
		Protected Overrides Sub AddBusinessRules()
			MyBase.AddBusinessRules()

			ValidationRules.AddRule(Of Timesheet, NoDuplicatesAllowedArgs)(AddressOf NoDuplicatesAllowed, _
												New NoDuplicatesAllowedArgs( _
												_TransactionNumberProperty, _
												"[jc].[TimeSheet]", _
												"TimeSheetNumber", _
												"TimeSheetId", _
												Nothing))

			ValidationRules.AddRule(Of Timesheet)(AddressOf CheckDateRange, _DateFromProperty, 0)
			' Changing EndDate re-runs the rules for StartDate, so the one CheckDateRange rule
			' covers both dates.
			ValidationRules.AddDependentProperty(_DateToProperty, _DateFromProperty)
		End Sub

		''' <summary>
		''' Fails when either date is still DateTime.MinValue or MaxValue, or when StartDate is
		''' later than EndDate. A start of 00:00 and an end of 23:59:59 on the same day passes. When
		''' the range is valid, every line's rules are re-run, so each date change also re-checks
		''' the lines.
		''' </summary>
		Private Shared Function CheckDateRange(ByVal target As Timesheet, ByVal e As Csla.Validation.RuleArgs) As Boolean

			If target.StartDate = DateTime.MinValue Or target.StartDate = DateTime.MaxValue _
			 Or target.EndDate = DateTime.MinValue Or target.EndDate = DateTime.MaxValue Then
				e.Description = "Date range entry must be valid."
				Return False
			End If

			If target.StartDate > target.EndDate Then
				e.Description = "Timesheet entry end date cannot be before start date."
				Return False
			End If

			target.Lines.ToList.ForEach(Sub(s) s.CheckRules(ValidationRuleState.OnFetch))

			Return True

		End Function

#End Region

#End Region


#Region " Data Access "

#Region "Constructors"
		Private Sub New()
			'require use of factory methods
		End Sub
#End Region

#Region "Factory Methods"
		''' <summary>
		''' Creates a new cloned copy of a TimeSheet. This feture is used to create 
		''' new documents based upon existing one.
		''' </summary>
		Public Shared Function FetchAndClone(ByVal sourceObject As ITransaction, ByVal transactionId As Integer) As Timesheet
			' The stored document is loaded first so its lines and header can be copied.
			Dim objTimesheet As Timesheet = CalvefenTransactionBase(Of Timesheet, TimesheetLineList, TimesheetLine).GetObject(sourceObject, transactionId)
			'clear non applicable values
			objTimesheet.LoadProperty(Timesheet._DefaultReferenceProperty, String.Empty)
			' Notes and DefaultReference are cleared on the fetched object before cloning, so the
			' copy starts with both empty.
			objTimesheet.LoadProperty(Timesheet._NotesProperty, String.Empty)
			Return Calvefen.Vision.Platform.Core.ObjectCloner.CloneAsNew(objTimesheet)
		End Function

		Public Overloads Shared Function GetObject(ByVal sourceObject As ITransaction, ByVal transactionNumber As String) As Timesheet
			' Only the transaction number is passed as a parameter; the table and column names are
			' fixed text formatted into the query.
			Dim id As Integer? = ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @TransactionNumber", "TimeSheetId", _
																		"[jc].[TimeSheet]", "TimeSheetNumber"), "@TransactionNumber", transactionNumber)

			Dim obj As Timesheet
			If id.HasValue Then
				obj = CalvefenTransactionBase(Of Timesheet, TimesheetLineList, TimesheetLine).GetObject(sourceObject, id.Value)
			Else
				' No matching row means the number does not exist, and the lookup throws rather
				' than returning Nothing.
				Throw New DoesNotExistException(GetType(Timesheet))
			End If

			Return obj
		End Function

		Friend Shared Function NewObject() As Timesheet
			Return DataPortal.Create(Of Timesheet)()
		End Function
#End Region

#Region " Data Access "
		Protected Overrides Sub DataPortal_Create()
			' LoadProperty skips the StartDate setter, so the start keeps whatever time SystemDate
			' carries, while the end is built at 23:59:59 of that day. All four copy-previous
			' flags start as True.
			Dim currentDate As Date = UserDefaultManager.GetManager.CM.SystemDate
			LoadProperty(Of Boolean)(_CopyPreviousLinesAccountProperty, True)
			LoadProperty(Of Boolean)(_CopyPreviousLinesReferenceProperty, True)
			LoadProperty(Of Boolean)(_CopyPreviousLinesTechnicianProperty, True)
			LoadProperty(Of Boolean)(_CopyPreviousLinesDateProperty, True)
			LoadProperty(_DateFromProperty, currentDate)
			LoadProperty(_DateToProperty, New Date(currentDate.Year, currentDate.Month, currentDate.Day, 23, 59, 59))

			'load business objects defaults
			LoadProperty(_LinesProperty, TimesheetLineList.NewList)

			MyBase.DataPortal_Create()
		End Sub

		<Transactional(TransactionalTypes.TransactionScope)> _
		Protected Overrides Sub DataPortal_Insert()
			DoInsertUpdate(False)
		End Sub

		<Transactional(TransactionalTypes.TransactionScope)> _
		Protected Overrides Sub DataPortal_Update()
			DoInsertUpdate(False)
		End Sub

		''' <summary>
		''' The procedure returns two result sets: the header row first and then the lines after
		''' NextResult. Having no header row raises DoesNotExistException.
		''' </summary>
		Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of Timesheet, Integer))
			Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

				Using cmd = ctx.Connection.CreateCommand
					cmd.CommandType = CommandType.StoredProcedure
					cmd.CommandText = "[jc].[getTimeSheet]"
					cmd.Parameters.AddWithValue("@TimeSheetId", criteria.Value)

					Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
						If Not dr.Read Then Throw New DoesNotExistException(Me.GetType)

						LoadProperty(_IdProperty, dr.GetInteger("TimeSheetId"))
						LoadProperty(_CopyPreviousLinesTechnicianProperty, dr.GetBoolean("CopyPreviousLinesTechnician"))
						LoadProperty(_CopyPreviousLinesReferenceProperty, dr.GetBoolean("CopyPreviousLinesReference"))
						LoadProperty(_CopyPreviousLinesAccountProperty, dr.GetBoolean("CopyPreviousLinesAccount"))
						LoadProperty(_CopyPreviousLinesDateProperty, dr.GetBoolean("CopyPreviousLinesDate"))
						LoadProperty(_DefaultReferenceProperty, dr.GetString("DefaultReference"))
						LoadProperty(_TransactionNumberProperty, dr.GetString("TimeSheetNumber"))
						' The IsAutomatic flag comes from the current numbering setting, not from
						' the stored row.
						If UseAutomaticNumbering Then LoadProperty(_IsAutomaticProperty, True)
						LoadProperty(_ReferenceProperty, dr.GetString("Reference"))
						LoadProperty(_DateFromProperty, dr.GetDateTime("DateFrom"))
						LoadProperty(_NotesProperty, dr.GetString("Notes"))
						Dim dateTo As Date = dr.GetDateTime("DateTo")
						' The stored end date is moved to 23:59:59 of its day, matching what the
						' EndDate setter would store.
						LoadProperty(_DateToProperty, New Date(dateTo.Year, dateTo.Month, dateTo.Day, 23, 59, 59))
						' A posted document is marked processed, which CanImportTransactionLines
						' checks.
						If dr.GetBoolean("IsPosted") Then Me.MarkProcessed()
						'load audit trail data
						_CreatedBy = dr.GetString("CreatedBy")
						_CreationDateTime = dr.GetDateTime("CreatedOn")
						_LastModifiedBy = dr.GetString("LastModifiedBy")
						_LastModifiedDateTime = dr.GetDateTime("LastModifiedOn")

						dr.NextResult()

						LoadProperty(_LinesProperty, TimesheetLineList.GetList(dr))

						'Check all object rules and property rules
						Me.CheckRules(ValidationRuleState.OnFetch)

					End Using
				End Using
			End Using
		End Sub

		''' <summary>
		''' Saves the header with the merge procedure and then the children. TimeSheetId and
		''' LastModifiedOn are input/output parameters: a new document sends its Id of 0 and gets
		''' back the key, and the audit time comes back from the call. IsNew is still True after the
		''' call here, so the Add or Edit log choice and the Id load use the state from before the
		''' save.
		''' </summary>
		Private Sub DoInsertUpdate(ByVal IsPosted As Boolean)
			Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

				Using cmd = ctx.Connection.CreateCommand
					cmd.CommandType = CommandType.StoredProcedure
					cmd.CommandText = "[jc].[mergeTimeSheet]"
					Dim pId As SqlClient.SqlParameter = cmd.Parameters.AddWithValue("@TimeSheetId", Id)
					pId.Direction = ParameterDirection.InputOutput

					Dim pLastUpdate As SqlClient.SqlParameter = cmd.Parameters.AddWithValue("@LastModifiedOn", DateTime.Now)
					pLastUpdate.Direction = ParameterDirection.InputOutput

					'assign transaction number if configured to do so
					If IsAutomatic AndAlso Me.IsNew Then LoadProperty(_TransactionNumberProperty, TransactionAutoNumber.GetNext(Me.GetType))

					'Set SqlParameters

					cmd.Parameters.AddWithValue("@TimeSheetNumber", TransactionNumber)
					cmd.Parameters.AddWithValue("@CopyPreviousLinesAccount", CopyPreviousLinesAccount)
					cmd.Parameters.AddWithValue("@CopyPreviousLinesTechnician", CopyPreviousLinesTechnician)
					cmd.Parameters.AddWithValue("@CopyPreviousLinesReference", CopyPreviousLinesReference)
					cmd.Parameters.AddWithValue("@CopyPreviousLinesDate", CopyPreviousLinesDate)
					cmd.Parameters.AddWithValue("@DefaultReference", DefaultReference)
					cmd.Parameters.AddWithValue("@Reference", Reference)
					cmd.Parameters.AddWithValue("@DateFrom", StartDate)
					cmd.Parameters.AddWithValue("@DateTo", EndDate)
					cmd.Parameters.AddWithValue("@IsPosted", IsPosted)
					' Totals are summed from the lines at save time rather than kept as stored
					' header fields.
					cmd.Parameters.AddWithValue("@TotalCharge", Lines.Sum(Function(obj) obj.Charge))

					cmd.Parameters.AddWithValue("@TotalCost", Lines.Sum(Function(obj) obj.Cost))

					cmd.Parameters.AddWithValue("@Notes", Notes)
					cmd.Parameters.AddWithValue("@UserId", Principal.CurrentPrincipal.UserId)
					cmd.Parameters.AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal.UserName)
					cmd.Parameters.AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")

					'if transaction is posted pass in batch and sequence no.
					If IsPosted Then
						cmd.Parameters.AddWithValue("@BatchNo", BatchNo)
						cmd.Parameters.AddWithValue("@SequenceNo", SequenceNo)
					End If
					cmd.ExecuteNonQuery()

					'update audit trail values
					_LastModifiedBy = Principal.CurrentPrincipal.UserName
					_LastModifiedDateTime = Convert.ToDateTime(pLastUpdate.Value)

					If IsPosted Then
						'log application event
						ApplicationLog.WriteEntry(Convert.ToInt32(pId.Value), Me.GetType, ApplicationLogAction.Process)
					Else
						'log application event
						ApplicationLog.WriteEntry(Convert.ToInt32(pId.Value), Me.GetType, If(IsNew, ApplicationLogAction.Add, ApplicationLogAction.Edit))
					End If

					If IsNew Then
						LoadProperty(_IdProperty, Convert.ToInt32(pId.Value))
						'load audit trail data
						_CreatedBy = _LastModifiedBy
						_CreationDateTime = _LastModifiedDateTime
					End If

					' update child objects
					Me.FieldManager.UpdateChildren(Me)
				End Using
			End Using
		End Sub

		''' <summary>
		''' The delete is logged before the procedure runs, inside the same transaction scope.
		''' </summary>
		<Transactional(TransactionalTypes.TransactionScope)> _
		Protected Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of Timesheet, Integer))
			Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
				'log application event
				ApplicationLog.WriteEntry(criteria.Value, Me.GetType, ApplicationLogAction.Delete)

				Using cmd = ctx.Connection.CreateCommand
					cmd.CommandType = CommandType.StoredProcedure
					cmd.CommandText = "[jc].[deleteTimeSheet]"

					Dim param As SqlClient.SqlParameter = cmd.Parameters.AddWithValue("@TimeSheetId", criteria.Value)

					cmd.ExecuteNonQuery()
				End Using
			End Using
		End Sub
#End Region

#End Region

#Region "No Apply Interface"
		''' <summary>
		''' Always 0, because a timesheet is not tied to a single account; the other members here
		''' map onto the timesheet's own type, Id and number.
		''' </summary>
		Private ReadOnly Property AccountId() As Integer Implements ITransactionDocument.AccountId
			Get
				Return 0
			End Get
		End Property

		Private ReadOnly Property SourceTransactionType() As Calvefen.Vision.Platform.Core.Enumerations.TransactionType Implements ITransactionDocument.SourceTransactionType
			Get
				Return Me.TransactionType
			End Get
		End Property

		Private ReadOnly Property TransactionId() As Integer Implements ITransactionDocument.TransactionId
			Get
				Return Id
			End Get
		End Property

		Private ReadOnly Property TransactionReference() As String Implements ITransactionDocument.TransactionReference
			Get
				Return Me.TransactionNumber
			End Get
		End Property

		Private ReadOnly Property DocumentTransactionType() As Calvefen.Vision.Platform.Core.Enumerations.TransactionType Implements ITransactionDocument.TransactionType
			Get
				Return Me.TransactionType
			End Get
		End Property

		''' <summary>
		''' Turns a loaded document into an unsaved copy. A new Id is read while the object still
		''' counts as existing. The number resets to the default auto-number text, or to empty when
		''' automatic numbering is off. Reference is cleared and the dates move to the system date.
		''' </summary>
		Private Sub CloneAsNew() Implements Calvefen.Vision.Platform.Core.ICloneAsNew.CloneAsNew
			Me.MarkNew()

			'load max id while still an existing object
			LoadProperty(_IdProperty, GetNextId())

			'when cloning as new always load a default value for document number
			If UseAutomaticNumbering Then
				LoadProperty(_TransactionNumberProperty, TransactionAutoNumber.GetDefaultText)
				LoadProperty(_IsAutomaticProperty, True)
			Else
				LoadProperty(_TransactionNumberProperty, String.Empty)
			End If

			'the below transaction specific areas of memory are also wiped out during 
			'a cloneasnew process.
			LoadProperty(_ReferenceProperty, String.Empty)
			LoadProperty(_DateFromProperty, CDate(UserDefaultManager.GetManager.CM.SystemDate))
			' EndDate is built from the StartDate loaded just above, so the copy covers a single
			' day ending at 23:59:59.
			LoadProperty(_DateToProperty, New Date(Me.StartDate.Year, Me.StartDate.Month, Me.StartDate.Day, 23, 59, 59))

			'rerun any rules that may be dependent upon variables being cleared
			CheckRules(ValidationRuleState.OnFetch)

		End Sub
#End Region

	End Class
End Namespace
