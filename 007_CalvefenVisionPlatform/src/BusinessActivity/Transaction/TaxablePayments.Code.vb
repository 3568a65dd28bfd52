' Builds a fixed-width text export of taxable payments from this object's payer details, five
' header result sets returned by a stored procedure, and the payment lines marked Include. GetData
' must run first: it fills TaxablePaymentsDataSet, and ProduceExportFile reads its tables H1, H2,
' H3, P1 and P2 by name. ProduceExportFile then writes supplier, payer, software, payee and
' file-total records in that order. Every field passes through FormatField or has a fixed length,
' so each record is exactly 996 characters. ArchiveExportFile then stores the written file's bytes
' in the database unless the run is a test run, and SaveArchivedFilesToDisk writes archived copies
' back out.
Imports Csla
Imports System.IO
Imports System.Text
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Calvefen.Vision.Platform.Commands

Namespace BusinessActivity.Transaction
    Partial Public Class TaxablePayments
        ''' <summary>
        ''' Padding modes for FormatField. The Left variants keep the text at the start and pad on
        ''' the right, and the Right variants pad on the left. The suffix names the pad character.
        ''' </summary>
        Private Enum TextAlignment
            LeftAlignFillWithSpaces
            LeftAlignFillWithZeroes
            RightAlignFillWithZeroes
            RightAlignFillWithSpaces
        End Enum
        Friend Shared Sub SplitAddress(ByVal addressStreet As String, ByRef AddressLine1 As String, ByRef AddressLine2 As String)
            If addressStreet.Contains(vbCrLf) Then
                addressStreet = addressStreet.Replace(vbCrLf, vbCr)
            End If
            If addressStreet.Contains(vbCr) Then
                AddressLine1 = addressStreet.Split(CChar(vbCr))(0)
                addressStreet = addressStreet.Substring(addressStreet.IndexOf(CChar(vbCr)) + 1)

            ElseIf (addressStreet.Contains(vbLf)) Then
                AddressLine1 = addressStreet.Split(CChar(vbLf))(0)
                addressStreet = addressStreet.Substring(addressStreet.IndexOf(CChar(vbLf)) + 1)
            Else
                AddressLine1 = addressStreet
                addressStreet = String.Empty
            End If

            ' Truncation keeps the first 38 characters, which matches the 38-wide address fields
            ' in the export records.
            If AddressLine1.Length > 38 Then
                AddressLine1 = AddressLine1.Substring(0, 38)
            End If

            If Not String.IsNullOrWhiteSpace(addressStreet) Then
                AddressLine2 = addressStreet.Replace(vbCrLf, " ").Replace(vbCr, " ").Replace(vbLf, " ")

                If AddressLine2.Length > 38 Then
                    AddressLine2 = AddressLine2.Substring(0, 38)
                End If
            End If
        End Sub
        ''' <summary>
        ''' Returns value padded and then cut to exactly len characters, which keeps every export
        ''' record at a fixed width. Padding only lengthens, so over-long input is truncated
        ''' afterwards, and the leftmost characters are kept even in the right-aligned modes. For
        ''' example, "AB" with len 5 and LeftAlignFillWithZeroes gives "AB000", "1234" with len 11
        ''' and RightAlignFillWithZeroes gives "00000001234", and "123456" with len 3 gives "123".
        ''' Nothing is rejected with an ArgumentException after a beep, so callers wrap values in
        ''' String.Format, which turns Nothing or DBNull into an empty string.
        ''' </summary>
        Private Function FormatField(ByVal value As String, ByVal len As Integer, Optional ByVal algn As TextAlignment = TextAlignment.LeftAlignFillWithSpaces) As String
            If value Is Nothing Then
                Beep()
                Throw New ArgumentException("Invalid value passed to format field function.")
            End If

            Select Case algn
                Case TextAlignment.LeftAlignFillWithSpaces
                    value = value.PadRight(len)
                Case TextAlignment.LeftAlignFillWithZeroes
                    value = value.PadRight(len, "0"c)
                Case TextAlignment.RightAlignFillWithSpaces
                    value = value.PadLeft(len)
                Case TextAlignment.RightAlignFillWithZeroes
                    value = value.PadLeft(len, "0"c)
            End Select

            If value.Length > len Then
                value = value.Substring(0, len)
            End If
            Return value
        End Function

#Region "Data Pre Load"

        ''' <summary>
        ''' Sets StartDate to the start of the first period, and EndDate to the end of the last
        ''' period, of the financial year that contains the system date held by the user default
        ''' manager. LoadProperty stores the values without running rules or the CanWriteProperty
        ''' check, so this works even when PeriodChoice is not Custom.
        ''' </summary>
        Private Sub SetDefaultFinancialYearDateRange()

            Dim finPeriods As FinancialPeriodLookupInfoList = FinancialPeriodLookupInfoList.GetList()

            Dim LKUPCurrentDate As Date

            'Get the current business date.
            LKUPCurrentDate = Common.UserDefaultManager.GetManager.CM.SystemDate

            'Set default financial year start/end dates.
            Dim currentPeriodId As Integer = finPeriods.GetPeriodId(LKUPCurrentDate)

            LoadProperty(_StartDateProperty, finPeriods.GetPeriodStartDate(finPeriods.GetYearStartPeriodId(LKUPCurrentDate)))
            LoadProperty(_EndDateProperty, finPeriods.GetPeriodEndDate(finPeriods.GetYearEndPeriodId(LKUPCurrentDate)))

        End Sub

#End Region

        ''' <summary>
        ''' Holds the result sets loaded by GetData. ProduceExportFile and WriteFileTotalDataRecord
        ''' both read its H1, H2, H3, P1 and P2 tables, so they must see the same loaded data.
        ''' </summary>
        Protected Shared ReadOnly _TaxablePaymentsDataSetProperty As PropertyInfo(Of DataSet) = RegisterProperty(Of DataSet)(Function(c) c.TaxablePaymentsDataSet)
        Public Property TaxablePaymentsDataSet() As DataSet
            Get
                Return GetProperty(_TaxablePaymentsDataSetProperty)
            End Get
            Set(ByVal Value As DataSet)
                SetProperty(_TaxablePaymentsDataSetProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' Runs the header stored procedure for EndDate and stores its result sets in
        ''' TaxablePaymentsDataSet under the names in tableNames, in result-set order. LoadProperty
        ''' replaces the data set without the change notification that SetProperty would raise.
        ''' </summary>
        Public Sub GetData() Implements ITaxablePayment.GetData

            Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                ' These names are applied only when the procedure returns exactly five result
                ' sets, and ProduceExportFile looks the tables up by these names.
                Dim tableNames() As String = {"H1", "H2", "H3", "P1", "P2"}

                Using cmd = cn.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[gl].[getTaxablePaymentHeader]"
                    ' A timeout of 600 seconds gives the procedure up to ten minutes.
                    cmd.CommandTimeout = 600

                    cmd.Parameters.AddWithValue("@EndDate", EndDate)

                    LoadProperty(_TaxablePaymentsDataSetProperty, LoadDataSet(cmd, tableNames))
                End Using

            End Using

        End Sub
        ''' <summary>
        ''' Fills a new DataSet from the command and renames its tables to TableNames in order.
        ''' Passthrough keeps the source column names, so rows are later read by the procedure's own
        ''' column names such as RecordLength. When TableNames is Nothing, or its count differs from
        ''' the number of tables, the tables keep the adapter's default names.
        ''' </summary>
        Private Shared Function LoadDataSet(ByVal cmd As SqlClient.SqlCommand, ByVal ParamArray TableNames() As String) As DataSet
            Dim ds As New DataSet
            Using da As New SqlClient.SqlDataAdapter(cmd)
                da.MissingMappingAction = MissingMappingAction.Passthrough
                da.Fill(ds)
                'Apply meaningful table names.
                If TableNames IsNot Nothing AndAlso TableNames.Count = ds.Tables.Count Then
                    For idx As Integer = 0 To TableNames.Count - 1
                        ds.Tables(idx).TableName = TableNames(idx)
                    Next
                End If
            End Using
            Return ds
        End Function

        ''' <summary>
        ''' Writes the export to FullFilePath, creating or overwriting the file, from the data
        ''' already loaded by GetData and from the included lines. The record order is fixed: three
        ''' supplier records, then payer identity, software and payee records, and finally the file
        ''' total. The file total's count is computed from the same tables and lines.
        ''' </summary>
        Public Sub ProduceExportFile() Implements ITaxablePayment.ProduceExportFile
            Using writer As StreamWriter = File.CreateText(FullFilePath)
                WriteSupplierDataRecord1(writer, TaxablePaymentsDataSet.Tables("H1"))
                WriteSupplierDataRecord2(writer, TaxablePaymentsDataSet.Tables("H2"))
                WriteSupplierDataRecord3(writer, TaxablePaymentsDataSet.Tables("H3"))

                WritePayerIdentityDataRecord(writer, TaxablePaymentsDataSet.Tables("P1"))
                WriteSoftwareDataRecord(writer, TaxablePaymentsDataSet.Tables("P2"))

                WritePayeeDataRecords(writer)

                WriteFileTotalDataRecord(writer, TaxablePaymentsDataSet)
                writer.Flush()
                writer.Close()
            End Using
        End Sub

        ''' <summary>
        ''' Writes one supplier record per H1 row. The length, identifier and report codes come from
        ''' the row, while the ABN, the test flag and the end date come from this object. Nothing is
        ''' written when the table is empty.
        ''' </summary>
        Private Sub WriteSupplierDataRecord1(ByVal writer As StreamWriter, ByVal dt As DataTable)
            If dt.Rows.Count = 0 Then Exit Sub
            Dim strBuilder As New StringBuilder()
            For Each row As DataRow In dt.Rows
                strBuilder.Append(FormatField(String.Format("{0}", row("RecordLength")), 3, TextAlignment.LeftAlignFillWithSpaces)) 'Record Length
                strBuilder.Append(FormatField(String.Format("{0}", row("RecordIdentifier")), 14, TextAlignment.LeftAlignFillWithSpaces)) 'Record Identifier
                ' Spaces are removed from the ABN before it is fitted to 11 characters, so "12 345
                ' 678 901" becomes "12345678901".
                strBuilder.Append(FormatField(String.Format("{0}", CompanyABN).Replace(" ", String.Empty), 11, TextAlignment.LeftAlignFillWithSpaces))
                ' This is a single character that does not pass through FormatField: T for a test
                ' run and P otherwise.
                strBuilder.Append(String.Format("{0}", If(ReadProperty(_TestRunProperty), "T", "P"))) 'Test Run Data?
                strBuilder.Append(FormatField(String.Format("{0}", Convert.ToDateTime(EndDate).ToString("ddMMyyyy")), 8, TextAlignment.LeftAlignFillWithSpaces))
                strBuilder.Append(FormatField(String.Format("{0}", row("DataType")), 1, TextAlignment.LeftAlignFillWithSpaces)) 'Data Type
                strBuilder.Append(FormatField(String.Format("{0}", row("TypeOfReport")), 1, TextAlignment.LeftAlignFillWithSpaces)) 'Type of Report
                strBuilder.Append(FormatField(String.Format("{0}", row("ReturnMediaFormat")), 1, TextAlignment.LeftAlignFillWithSpaces)) 'Return Media Format
                strBuilder.Append(FormatField(String.Format("{0}", row("ATOReportSpecification")), 10, TextAlignment.LeftAlignFillWithSpaces)) 'ATO Report Specification
                ' The fields used so far total 3+14+11+1+8+1+1+1+10 = 50 characters, and 946
                ' spaces bring the record to 996.
                strBuilder.Append(String.Empty.PadLeft(946)) 'Spare Area
                'Output the current reords results to the stream.
                writer.WriteLine(strBuilder)
                ' Clearing after each WriteLine keeps one record per line; without it, the next
                ' row would be appended to this row's text.
                strBuilder.Clear()
            Next
        End Sub


        ''' <summary>
        ''' Writes one record per H2 row. The company name, contact, phone and fax come from this
        ''' object and the file reference comes from the row. The widths 3+14+200+38+15+15+16 = 301,
        ''' plus 695 spaces, give 996.
        ''' </summary>
        Private Sub WriteSupplierDataRecord2(ByVal writer As StreamWriter, ByVal dt As DataTable)
            If dt.Rows.Count = 0 Then Exit Sub
            Dim strBuilder As New StringBuilder()
            For Each row As DataRow In dt.Rows
                strBuilder.Append(FormatField(String.Format("{0}", row("RecordLength")), 3, TextAlignment.LeftAlignFillWithSpaces)) 'Record Length
                strBuilder.Append(FormatField(String.Format("{0}", row("RecordIdentifier")), 14, TextAlignment.LeftAlignFillWithSpaces)) 'Record Identifier
                strBuilder.Append(FormatField(String.Format("{0}", CompanyName), 200, TextAlignment.LeftAlignFillWithSpaces)) 'Company Name
                strBuilder.Append(FormatField(String.Format("{0}", ContactName), 38, TextAlignment.LeftAlignFillWithSpaces)) 'Contact Name
                ' PhoneNumber is limited to 12 characters by its validation, so this 15-wide field
                ' is normally padded with spaces.
                strBuilder.Append(FormatField(String.Format("{0}", PhoneNumber), 15, TextAlignment.LeftAlignFillWithSpaces))
                strBuilder.Append(FormatField(String.Format("{0}", FaxNumber), 15, TextAlignment.LeftAlignFillWithSpaces))
                strBuilder.Append(FormatField(String.Format("{0}", row("FileReference")), 16, TextAlignment.LeftAlignFillWithSpaces))
                strBuilder.Append(String.Empty.PadLeft(695)) 'Spare Area
                'Output the current reords results to the stream.
                writer.WriteLine(strBuilder)
                strBuilder.Clear()
            Next
        End Sub

        ''' <summary>
        ''' Writes one record per H3 row carrying the physical address, postal address and email
        ''' from this object. Only the length and identifier come from the row. The used widths
        ''' total 353, and 643 spaces bring the record to 996.
        ''' </summary>
        Private Sub WriteSupplierDataRecord3(ByVal writer As StreamWriter, ByVal dt As DataTable)
            If dt.Rows.Count = 0 Then Exit Sub
            Dim strBuilder As New StringBuilder()
            For Each row As DataRow In dt.Rows
                strBuilder.Append(FormatField(String.Format("{0}", row("RecordLength")), 3, TextAlignment.LeftAlignFillWithSpaces)) 'Record Length
                strBuilder.Append(FormatField(String.Format("{0}", row("RecordIdentifier")), 14, TextAlignment.LeftAlignFillWithSpaces)) 'Record Identifier
                strBuilder.Append(FormatField(String.Format("{0}", PhysicalAddressLine1), 38, TextAlignment.LeftAlignFillWithSpaces)) 'Physical Address Line 1
                strBuilder.Append(FormatField(String.Format("{0}", PhysicalAddressLine2), 38, TextAlignment.LeftAlignFillWithSpaces)) 'Physical Address Line 2
                strBuilder.Append(FormatField(String.Format("{0}", PhysicalSuburb), 27, TextAlignment.LeftAlignFillWithSpaces))
                ' PhysicalState is an enum, so String.Format writes its member name, which is then
                ' cut or padded to 3 characters.
                strBuilder.Append(FormatField(String.Format("{0}", PhysicalState), 3, TextAlignment.LeftAlignFillWithSpaces))
                strBuilder.Append(FormatField(String.Format("{0}", PhysicalPostCode), 4, TextAlignment.LeftAlignFillWithSpaces))
                strBuilder.Append(FormatField(String.Format("{0}", PhysicalCountry), 20, TextAlignment.LeftAlignFillWithSpaces))
                strBuilder.Append(FormatField(String.Format("{0}", PostalAddressLine1), 38, TextAlignment.LeftAlignFillWithSpaces)) 'Postal Address Line 1
                strBuilder.Append(FormatField(String.Format("{0}", PostalAddressLine2), 38, TextAlignment.LeftAlignFillWithSpaces)) 'Postal Address Line 2
                strBuilder.Append(FormatField(String.Format("{0}", PostalSuburb), 27, TextAlignment.LeftAlignFillWithSpaces))
                strBuilder.Append(FormatField(String.Format("{0}", PostalState), 3, TextAlignment.LeftAlignFillWithSpaces))
                strBuilder.Append(FormatField(String.Format("{0}", PostalPostCode), 4, TextAlignment.LeftAlignFillWithSpaces))
                strBuilder.Append(FormatField(String.Format("{0}", PostalCountry), 20, TextAlignment.LeftAlignFillWithSpaces))
                strBuilder.Append(FormatField(String.Format("{0}", EmailAddress), 76, TextAlignment.LeftAlignFillWithSpaces)) 'EmailAddress
                strBuilder.Append(String.Empty.PadLeft(643)) 'Spare Area
                'Output the current reords results to the stream.
                writer.WriteLine(strBuilder)
                strBuilder.Clear()
            Next
        End Sub

        ''' <summary>
        ''' Writes one payer record per P1 row. The branch number and trading name come from the
        ''' row, the identity, address and contact details come from this object, and the year is
        ''' the four-digit year of EndDate. The identifier here is 8 wide, against 14 in the
        ''' supplier records. The widths total 703, and 293 spaces make 996.
        ''' </summary>
        Private Sub WritePayerIdentityDataRecord(ByVal writer As StreamWriter, ByVal dt As DataTable)
            If dt.Rows.Count = 0 Then Exit Sub
            Dim strBuilder As New StringBuilder()
            For Each row As DataRow In dt.Rows
                strBuilder.Append(FormatField(String.Format("{0}", row("RecordLength")), 3, TextAlignment.LeftAlignFillWithSpaces)) 'Record Length
                strBuilder.Append(FormatField(String.Format("{0}", row("RecordIdentifier")), 8, TextAlignment.LeftAlignFillWithSpaces)) 'Record Identifier
                strBuilder.Append(FormatField(String.Format("{0}", CompanyABN).Replace(" ", String.Empty), 11, TextAlignment.LeftAlignFillWithSpaces))
                strBuilder.Append(FormatField(String.Format("{0}", row("BranchNumber")), 3, TextAlignment.LeftAlignFillWithSpaces)) 'Branch Number
                strBuilder.Append(FormatField(String.Format("{0}", Convert.ToDateTime(EndDate).ToString("yyyy")), 4, TextAlignment.LeftAlignFillWithSpaces))
                strBuilder.Append(FormatField(String.Format("{0}", CompanyName), 200, TextAlignment.LeftAlignFillWithSpaces)) 'Company Name
                strBuilder.Append(FormatField(String.Format("{0}", row("PayerTradingName")), 200, TextAlignment.LeftAlignFillWithSpaces))
                strBuilder.Append(FormatField(String.Format("{0}", PhysicalAddressLine1), 38, TextAlignment.LeftAlignFillWithSpaces))
                strBuilder.Append(FormatField(String.Format("{0}", PhysicalAddressLine2), 38, TextAlignment.LeftAlignFillWithSpaces))
                strBuilder.Append(FormatField(String.Format("{0}", PhysicalSuburb), 27, TextAlignment.LeftAlignFillWithSpaces)) 'Physical Suburb
                strBuilder.Append(FormatField(String.Format("{0}", PhysicalState), 3, TextAlignment.LeftAlignFillWithSpaces))
                strBuilder.Append(FormatField(String.Format("{0}", PhysicalPostCode), 4, TextAlignment.LeftAlignFillWithSpaces))
                strBuilder.Append(FormatField(String.Format("{0}", PhysicalCountry), 20, TextAlignment.LeftAlignFillWithSpaces))
                strBuilder.Append(FormatField(String.Format("{0}", ContactName), 38, TextAlignment.LeftAlignFillWithSpaces)) 'Contact Name
                strBuilder.Append(FormatField(String.Format("{0}", PhoneNumber), 15, TextAlignment.LeftAlignFillWithSpaces)) 'Phone Number
                strBuilder.Append(FormatField(String.Format("{0}", FaxNumber), 15, TextAlignment.LeftAlignFillWithSpaces)) 'Fax Number
                strBuilder.Append(FormatField(String.Format("{0}", EmailAddress), 76, TextAlignment.LeftAlignFillWithSpaces)) 'EmailAddress
                strBuilder.Append(String.Empty.PadLeft(293)) 'Spare Area

                'Output the current reords results to the stream.
                writer.WriteLine(strBuilder)
                strBuilder.Clear()
            Next 'row
        End Sub

        ''' <summary>
        ''' Writes one record per P2 row. It names the software as the row's product type, a space,
        ''' then Major.Minor of the running application's version, padded to 80. The widths 3+8+80,
        ''' plus 905 spaces, give 996.
        ''' </summary>
        Private Sub WriteSoftwareDataRecord(ByVal writer As StreamWriter, ByVal dt As DataTable)
            If dt.Rows.Count = 0 Then Exit Sub
            Dim strBuilder As New StringBuilder()
            For Each row As DataRow In dt.Rows
                strBuilder.Append(FormatField(String.Format("{0}", row("RecordLength")), 3, TextAlignment.LeftAlignFillWithSpaces)) 'Record Length
                strBuilder.Append(FormatField(String.Format("{0}", row("RecordIdentifier")), 8, TextAlignment.LeftAlignFillWithSpaces)) 'Record Identifier
                strBuilder.Append(FormatField(String.Format("{0} {1}.{2}", row("SoftwareProductType"), My.Application.Info.Version.Major, My.Application.Info.Version.Minor), 80, TextAlignment.LeftAlignFillWithSpaces)) 'SoftwareProduct

                strBuilder.Append(String.Empty.PadLeft(905)) 'Spare Area
                'Output the current reords results to the stream.
                writer.WriteLine(strBuilder)
                strBuilder.Clear()
            Next 'row
        End Sub
        ''' <summary>
        ''' Writes one 996-character record for each line whose Include is True, in list order. The
        ''' length, identifier and several flags are literals here rather than values from the
        ''' header tables. The early exit covers only an empty list; lines that are not included are
        ''' skipped by the filter.
        ''' </summary>
        Private Sub WritePayeeDataRecords(ByVal writer As StreamWriter)
            If TransactionLines.Count = 0 Then Exit Sub
            Dim strBuilder As New StringBuilder()
            For Each Line As TaxablePaymentsLine In TransactionLines.Where(Function(obj1) obj1.Include = True).ToList
                strBuilder.Append(FormatField("996", 3, TextAlignment.LeftAlignFillWithSpaces)) 'Record Length
                strBuilder.Append(FormatField("DPAIVS", 6, TextAlignment.LeftAlignFillWithSpaces)) 'Record Identifier
                ' The ABN, BSB and account number are padded with zeroes on the right, so a
                ' five-digit BSB "12345" becomes "123450".
                strBuilder.Append(FormatField(String.Format("{0}", Line.PayeeABN).Replace(" ", String.Empty), 11, TextAlignment.LeftAlignFillWithZeroes)) 'ABN
                strBuilder.Append(FormatField(String.Format("{0}", Line.PayeeSurname), 30, TextAlignment.LeftAlignFillWithSpaces)) 'Payee Surname
                strBuilder.Append(FormatField(String.Format("{0}", Line.PayeeFirstName), 15, TextAlignment.LeftAlignFillWithSpaces)) 'Payee First Name
                strBuilder.Append(FormatField(String.Format("{0}", Line.PayeeSecondName), 15, TextAlignment.LeftAlignFillWithSpaces)) 'Payee Second Name
                strBuilder.Append(FormatField(String.Format("{0}", Line.PayeeNonIndividualBusinessName), 200, TextAlignment.LeftAlignFillWithSpaces)) 'Payee Non Individual Business Name
                strBuilder.Append(FormatField(String.Format("{0}", Line.PayeeTradingName), 200, TextAlignment.LeftAlignFillWithSpaces)) 'Payee Trading Name
                strBuilder.Append(FormatField(String.Format("{0}", Line.PayeeAddressLine1), 38, TextAlignment.LeftAlignFillWithSpaces)) 'Payee Address Line 1
                strBuilder.Append(FormatField(String.Format("{0}", Line.PayeeAddressLine2), 38, TextAlignment.LeftAlignFillWithSpaces)) 'Payee Address Line 2
                strBuilder.Append(FormatField(String.Format("{0}", Line.PayeeSuburb), 27, TextAlignment.LeftAlignFillWithSpaces)) 'Payee Suburb
                strBuilder.Append(FormatField(String.Format("{0}", Line.PayeeState), 3, TextAlignment.LeftAlignFillWithSpaces)) 'Payee State
                strBuilder.Append(FormatField(String.Format("{0}", Line.PayeePostCode), 4, TextAlignment.LeftAlignFillWithSpaces)) 'Payee PostCode
                strBuilder.Append(FormatField(String.Format("{0}", Line.PayeeCountry), 20, TextAlignment.LeftAlignFillWithSpaces)) 'Payee Country
                strBuilder.Append(FormatField(String.Format("{0}", Line.PayeeContactPhoneNumber), 15, TextAlignment.LeftAlignFillWithSpaces)) 'Payee Contact Phone Number
                strBuilder.Append(FormatField(String.Format("{0}", Line.PayeeBSB), 6, TextAlignment.LeftAlignFillWithZeroes)) 'Payee BSB
                strBuilder.Append(FormatField(String.Format("{0}", Line.PayeeBankAccountNumber), 9, TextAlignment.LeftAlignFillWithZeroes)) 'Payee Bank Account Number
                ' Each amount is written as its default String.Format text, then padded on the
                ' left with zeroes to 11 characters, so "1234" becomes "00000001234". A longer
                ' text keeps its first 11 characters.
                strBuilder.Append(FormatField(String.Format("{0}", Line.GrossAmountPaidAmount), 11, TextAlignment.RightAlignFillWithZeroes)) 'Gross Amount
                strBuilder.Append(FormatField(String.Format("{0}", Line.TotalTaxWithheld), 11, TextAlignment.RightAlignFillWithZeroes)) 'Total Tax Withheld
                strBuilder.Append(FormatField(String.Format("{0}", Line.TotalGST), 11, TextAlignment.RightAlignFillWithZeroes)) 'Total GST
                ' The period is always "P" and the year always "00000000", and the two blocks that
                ' follow are blank fields of 200 and 76 characters.
                strBuilder.Append(FormatField("P", 1, TextAlignment.RightAlignFillWithZeroes)) 'Payee Payment Period
                strBuilder.Append("00000000") 'Payee Payment Year
                strBuilder.Append(String.Empty.PadLeft(200))
                strBuilder.Append(String.Empty.PadLeft(76)) 'Payee EmailAddress
                ' The EFTR indicator is always N. The amendment flag is A when AmendmentIndicator
                ' is True and O otherwise.
                strBuilder.Append((FormatField("N", 1, TextAlignment.LeftAlignFillWithSpaces))) 'EFTR Creditor Indicator
                strBuilder.Append(FormatField(String.Format("{0}", If(Line.AmendmentIndicator, "A", "O")), 1, TextAlignment.LeftAlignFillWithSpaces)) 'Amendment Indicator

                ' The used widths total 960, so 36 spaces complete the 996 characters.
                strBuilder.Append(String.Empty.PadLeft(36)) 'Spare Area
                'Output the current reords results to the stream.
                writer.WriteLine(strBuilder)
                strBuilder.Clear()
            Next
        End Sub


        ''' <summary>
        ''' Writes the final record, holding the number of records in the file as an 8-digit
        ''' zero-padded count. The count is the rows of the five header tables, plus the included
        ''' lines, plus one for this total record, which equals the number of lines
        ''' ProduceExportFile writes. Example: one row in each table and three included lines give 5
        ''' + 3 + 1 = 9, written as "00000009".
        ''' </summary>
        Private Sub WriteFileTotalDataRecord(ByVal writer As StreamWriter, ByVal ds As DataSet)
            Dim strBuilder As New StringBuilder()
            Dim GroupingRecords =
                (ds.Tables("H1").Rows.Count + ds.Tables("H2").Rows.Count + ds.Tables("H3").Rows.Count +
                ds.Tables("P1").Rows.Count + ds.Tables("P2").Rows.Count)
            Dim TotalPayees As Integer = TransactionLines.
                Where(Function(obj) obj.Include = True).Count + 1
            Dim TotalRecords As Integer = GroupingRecords + TotalPayees
            strBuilder.Append(FormatField("996", 3, TextAlignment.LeftAlignFillWithSpaces)) 'Record Length
            strBuilder.Append(FormatField("FILE-TOTAL", 10, TextAlignment.LeftAlignFillWithSpaces)) 'Record Identifier
            strBuilder.Append(FormatField(String.Format("{0}", TotalRecords), 8, TextAlignment.RightAlignFillWithZeroes))
            strBuilder.Append(String.Empty.PadLeft(975)) 'Spare Area

            'Output the current reords results to the stream.
            writer.WriteLine(strBuilder)
        End Sub

        ''' <summary>
        ''' Reads the FileData column of every row in the archive table, with no filter, and writes
        ''' each value to its own numbered file beside the export. With FullFilePath "Out\TPARfile",
        ''' the rows become "Out\TPARfile_1.txt", "Out\TPARfile_2.txt" and so on, in reader order.
        ''' Existing files with those names are overwritten.
        ''' </summary>
        Private Sub SaveArchivedFilesToDisk()
            Dim cnt As Integer
            Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd = cn.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("Select {1} FROM {0} ",
                                                    "[gl].[TaxablePaymentArchive] ",
                                                    "[FileData]")

                    Using dr = New ExtendedSafeDataReader(cmd.ExecuteReader)
                        Do While dr.Read()
                            cnt += 1
                            File.WriteAllBytes(String.Format("{0}_{1}{2}", FullFilePath, cnt, ".txt"), TryCast(dr.GetValue("FileData"), Byte()))
                        Loop
                    End Using

                End Using

            End Using

        End Sub
        ''' <summary>
        ''' Stores the written export in the database through the merge procedure. It passes the
        ''' calendar year of EndDate as the financial year, the file's bytes and TaxCodes. It reads
        ''' the file from FullFilePath, so it must run after ProduceExportFile, and test runs return
        ''' without archiving.
        ''' </summary>
        Private Sub ArchiveExportFile()
            If TestRun = True Then Exit Sub

            Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cn.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[gl].[mergeTaxablePaymentArchive]"
                    cmd.CommandTimeout = 600


                    With cmd
                        .Parameters.AddWithValue("@FinancialYear", EndDate.Year)
                        .Parameters.AddWithValue("@FileData", CommonCommands.ConvertFileToByteArray(FullFilePath))
                        .Parameters.AddWithValue("@TaxCodes", Me.TaxCodes)
                        .ExecuteNonQuery()
                    End With
                End Using
            End Using

        End Sub

    End Class
End Namespace
