' Writes the tax audit data for Singapore as an indented UTF-8 XML file and, unless only a preview
' is wanted, saves it as the export file. OnExport opens the writer on the preview file name and
' writes a Company root element. It then calls the four section writers in a fixed order (company
' details, purchase lines, supply lines, general ledger lines), each reading one table of
' TaxAuditData. Each section writer closes every element it opens, so the root's closing element
' pairs with the one opened here. A table with no rows produces no section element at all.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Common

Namespace BusinessActivity

    <Serializable()>
    Public Class TaxAuditSGP
        Inherits TaxAudit

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Returns the path of the written file in both modes; previewOnly only decides whether
        ''' SaveExportFile is called afterwards.
        ''' </summary>
        Public Overrides Function OnExport(previewOnly As Boolean) As String

            Dim fileName = FileNameForPreview
            Dim textWriter As New Xml.XmlTextWriter(fileName, System.Text.Encoding.UTF8)
            Try

            ' Passing True writes the XML declaration with standalone set to yes; the lines below
            ' then indent each nesting level by two spaces.
            textWriter.WriteStartDocument(True)
            textWriter.Formatting = Xml.Formatting.Indented
            textWriter.Indentation = 2

            textWriter.WriteStartElement("Company")

            DoCompanyInfo(textWriter, TaxAuditData.Tables("Company"))

            DoPurchaseLines(textWriter, TaxAuditData.Tables("Purchase"))

            DoSupplyLines(textWriter, TaxAuditData.Tables("Supply"))

            DoGLLines(textWriter, TaxAuditData.Tables("GLData"))

            textWriter.WriteEndElement()

            textWriter.WriteEndDocument()
            Finally
                ' Closing in Finally releases the file even when a section throws, but the
                ' exception then propagates and the save below does not run.
                textWriter.Close()
            End Try

            If Not previewOnly Then
                Me.SaveExportFile(fileName)
            End If

            Return fileName

        End Function

        ''' <summary>
        ''' Writes a single CompanyInfo element; if the table held several rows, their fields would
        ''' repeat inside that one element rather than in separate ones.
        ''' </summary>
        Private Sub DoCompanyInfo(writer As System.Xml.XmlTextWriter, dt As DataTable)

            If dt.Rows.Count = 0 Then Exit Sub

            writer.WriteStartElement("CompanyInfo")

            For Each dr As DataRow In dt.Rows
                writer.WriteStartElement("CompanyName")
                writer.WriteString(dr("CompanyName").ToString)
                writer.WriteEndElement()
                writer.WriteStartElement("CompanyUEN")
                writer.WriteString(dr("CompanyNumber").ToString)
                writer.WriteEndElement()
                writer.WriteStartElement("GSTNo")
                writer.WriteString(dr("TaxNumber").ToString)
                writer.WriteEndElement()
                writer.WriteStartElement("PeriodStart")
                ' Dates are written as four-digit year, two-digit month and two-digit day joined
                ' by hyphens. IAFCreationDate below uses today's local date at export time instead
                ' of a row value.
                writer.WriteString(Convert.ToDateTime(dr("StartDate")).ToString("yyyy-MM-dd"))
                writer.WriteEndElement()
                writer.WriteStartElement("PeriodEnd")
                writer.WriteString(Convert.ToDateTime(dr("EndDate")).ToString("yyyy-MM-dd"))
                writer.WriteEndElement()
                writer.WriteStartElement("IAFCreationDate")
                writer.WriteString(DateTime.Now.ToString("yyyy-MM-dd"))
                writer.WriteEndElement()
                writer.WriteStartElement("ProductVersion")
                ' ProductVersion is fixed text plus the running assembly version, and IAFVersion
                ' is fixed text.
                writer.WriteString("Calvefen Vision " & VersionDetails.ApplicationAssemblyVersion)
                writer.WriteEndElement()
                writer.WriteStartElement("IAFVersion")
                writer.WriteString("IAFv1.0.0")
                writer.WriteEndElement()
            Next

            writer.WriteEndElement()

        End Sub

        ''' <summary>
        ''' Writes one Purchase element whose attributes total the whole table, followed by one
        ''' PurchaseLines child per row with its child elements in a fixed order.
        ''' </summary>
        Private Sub DoPurchaseLines(writer As System.Xml.XmlTextWriter, dt As DataTable)

            If dt.Rows.Count = 0 Then Exit Sub

            Dim currencyZero As Boolean = False

            writer.WriteStartElement("Purchase")
            ' Totals are computed over all rows before the loop. With rows Total 107, Tax 7 and
            ' Total 214, Tax 14, PurchaseTotalSGD is 321 minus 21, giving 300, GSTTotalSGD is 21,
            ' and TransactionCountTotal, counted through the Total column, is 2.
            writer.WriteAttributeString("PurchaseTotalSGD", FormatDecimalAmount(Convert.ToDecimal(dt.Compute("SUM(Total)-SUM(Tax)", String.Empty))))
            writer.WriteAttributeString("GSTTotalSGD", FormatDecimalAmount(Convert.ToDecimal(dt.Compute("SUM(Tax)", String.Empty))))
            writer.WriteAttributeString("TransactionCountTotal", Convert.ToInt32(dt.Compute("COUNT(Total)", String.Empty)).ToString)

            For Each dr As DataRow In dt.Rows
                writer.WriteStartElement("PurchaseLines")
                writer.WriteStartElement("SupplierName")
                writer.WriteString(dr("Name").ToString)
                writer.WriteEndElement()
                writer.WriteStartElement("SupplierUEN")
                writer.WriteString(dr("TaxNumber").ToString)
                writer.WriteEndElement()
                writer.WriteStartElement("InvoiceDate")
                writer.WriteString(Convert.ToDateTime(dr("TransactionDate")).ToString("yyyy-MM-dd"))
                writer.WriteEndElement()
                writer.WriteStartElement("InvoiceNo")
                writer.WriteString(dr("TransactionNumber").ToString)
                writer.WriteEndElement()
                writer.WriteStartElement("LineNo")
                writer.WriteString(dr("LineId").ToString)
                writer.WriteEndElement()
                writer.WriteStartElement("ProductDescription")
                writer.WriteString(dr("LineDescription").ToString)
                writer.WriteEndElement()
                writer.WriteStartElement("PurchaseValueSGD")
                ' The line value is net of tax (Total minus Tax), the same basis as the
                ' PurchaseTotalSGD attribute.
                writer.WriteString(FormatDecimalAmount(Convert.ToDecimal(dr("Total")) - Convert.ToDecimal(dr("Tax"))))
                writer.WriteEndElement()
                writer.WriteStartElement("GSTValueSGD")
                writer.WriteString(FormatDecimalAmount(Convert.ToDecimal(dr("Tax"))))
                writer.WriteEndElement()
                writer.WriteStartElement("TaxCode")
                writer.WriteString(dr("TaxCode").ToString)
                writer.WriteEndElement()
                ' currencyZero is true when the net base amount equals the net foreign amount.
                ' Total 107, Tax 7, ForeignTotal 107 and ForeignTax 7 give 100 = 100, so FCYCode
                ' becomes XXX and both foreign amounts become the literal 0. ForeignTotal 80 with
                ' ForeignTax 5.6 gives 100 against 74.4, so the row's CurrencyCode, 74.4 and 5.6
                ' are written through FormatDecimalAmount.
                currencyZero = (Convert.ToDecimal(dr("Total")) - Convert.ToDecimal(dr("Tax"))) = (Convert.ToDecimal(dr("ForeignTotal")) - Convert.ToDecimal(dr("ForeignTax")))
                writer.WriteStartElement("FCYCode")
                writer.WriteString(If(currencyZero, "XXX", dr("CurrencyCode").ToString))
                writer.WriteEndElement()
                writer.WriteStartElement("PurchaseFCY")
                writer.WriteString(If(currencyZero, "0", FormatDecimalAmount(Convert.ToDecimal(dr("ForeignTotal")) - Convert.ToDecimal(dr("ForeignTax")))))
                writer.WriteEndElement()
                writer.WriteStartElement("GSTFCY")
                writer.WriteString(If(currencyZero, "0", FormatDecimalAmount(Convert.ToDecimal(dr("ForeignTax")))))
                writer.WriteEndElement()
                writer.WriteEndElement()
            Next

            writer.WriteEndElement()

        End Sub

        ''' <summary>
        ''' Same totals and line layout as DoPurchaseLines, but with customer element names and one
        ''' extra Country element.
        ''' </summary>
        Private Sub DoSupplyLines(writer As System.Xml.XmlTextWriter, dt As DataTable)

            If dt.Rows.Count = 0 Then Exit Sub

            Dim currencyZero As Boolean = False

            writer.WriteStartElement("Supply")
            writer.WriteAttributeString("SupplyTotalSGD", FormatDecimalAmount(Convert.ToDecimal(dt.Compute("SUM(Total)-SUM(Tax)", String.Empty))))
            writer.WriteAttributeString("GSTTotalSGD", FormatDecimalAmount(Convert.ToDecimal(dt.Compute("SUM(Tax)", String.Empty))))
            writer.WriteAttributeString("TransactionCountTotal", Convert.ToInt32(dt.Compute("COUNT(Total)", String.Empty)).ToString)

            For Each dr As DataRow In dt.Rows
                writer.WriteStartElement("SupplyLines")
                writer.WriteStartElement("CustomerName")
                writer.WriteString(dr("Name").ToString)
                writer.WriteEndElement()
                writer.WriteStartElement("CustomerUEN")
                writer.WriteString(dr("TaxNumber").ToString)
                writer.WriteEndElement()
                writer.WriteStartElement("InvoiceDate")
                writer.WriteString(Convert.ToDateTime(dr("TransactionDate")).ToString("yyyy-MM-dd"))
                writer.WriteEndElement()
                writer.WriteStartElement("InvoiceNo")
                writer.WriteString(dr("TransactionNumber").ToString)
                writer.WriteEndElement()
                writer.WriteStartElement("LineNo")
                writer.WriteString(dr("LineId").ToString)
                writer.WriteEndElement()
                writer.WriteStartElement("ProductDescription")
                writer.WriteString(dr("LineDescription").ToString)
                writer.WriteEndElement()
                writer.WriteStartElement("SupplyValueSGD")
                writer.WriteString(FormatDecimalAmount(Convert.ToDecimal(dr("Total")) - Convert.ToDecimal(dr("Tax"))))
                writer.WriteEndElement()
                writer.WriteStartElement("GSTValueSGD")
                writer.WriteString(FormatDecimalAmount(Convert.ToDecimal(dr("Tax"))))
                writer.WriteEndElement()
                writer.WriteStartElement("TaxCode")
                writer.WriteString(dr("TaxCode").ToString)
                writer.WriteEndElement()
                ' Same comparison as for purchases. When the net base and foreign amounts differ,
                ' the row's PostalCountry is also written between TaxCode and FCYCode, so a line's
                ' element list depends on its amounts.
                currencyZero = (Convert.ToDecimal(dr("Total")) - Convert.ToDecimal(dr("Tax"))) = (Convert.ToDecimal(dr("ForeignTotal")) - Convert.ToDecimal(dr("ForeignTax")))
                If Not currencyZero Then
                    writer.WriteStartElement("Country")
                    writer.WriteString(dr("PostalCountry").ToString)
                    writer.WriteEndElement()
                End If
                writer.WriteStartElement("FCYCode")
                writer.WriteString(If(currencyZero, "XXX", dr("CurrencyCode").ToString))
                writer.WriteEndElement()
                writer.WriteStartElement("SupplyFCY")
                writer.WriteString(If(currencyZero, "0", FormatDecimalAmount(Convert.ToDecimal(dr("ForeignTotal")) - Convert.ToDecimal(dr("ForeignTax")))))
                writer.WriteEndElement()
                writer.WriteStartElement("GSTFCY")
                writer.WriteString(If(currencyZero, "0", FormatDecimalAmount(Convert.ToDecimal(dr("ForeignTax")))))
                writer.WriteEndElement()
                writer.WriteEndElement()
            Next

            writer.WriteEndElement()

        End Sub

        ''' <summary>
        ''' Writes one GLData element carrying debit and credit totals, a row count and the base
        ''' currency code, then one GLDataLines child per row.
        ''' </summary>
        Private Sub DoGLLines(writer As System.Xml.XmlTextWriter, dt As DataTable)

            ' these are not in SG guidelines, but possibly required to show imbalance in the IRAS8 filing
            If dt.Rows.Count = 0 Then Exit Sub

            Dim lineType As String = String.Empty
            Dim document As String = String.Empty
            Dim documentPart As String = String.Empty
            Dim amount As Decimal = 0

            writer.WriteStartElement("GLData")
            ' The totals sum every row's stored Debit and Credit, opening balance rows included,
            ' even though those rows are written below with zero debit and credit.
            writer.WriteAttributeString("TotalDebit", FormatDecimalAmount(Convert.ToDecimal(dt.Compute("SUM(Debit)", String.Empty))))
            writer.WriteAttributeString("TotalCredit", FormatDecimalAmount(Convert.ToDecimal(dt.Compute("SUM(Credit)", String.Empty))))
            writer.WriteAttributeString("TransactionCountTotal", Convert.ToInt32(dt.Compute("COUNT(Debit)", String.Empty)).ToString)
            ' The code of the base currency, looked up when the file is written.
            writer.WriteAttributeString("GLTCurrency", CurrencyDetailInfo.GetBaseCurrency().Code)

            For Each dr As DataRow In dt.Rows
                writer.WriteStartElement("GLDataLines")
                writer.WriteStartElement("TransactionDate")
                writer.WriteString(Convert.ToDateTime(dr("TransactionDate")).ToString("yyyy-MM-dd"))
                writer.WriteEndElement()
                writer.WriteStartElement("AccountID")
                writer.WriteString(dr("AccountID").ToString)
                writer.WriteEndElement()
                writer.WriteStartElement("AccountName")
                writer.WriteString(dr("AccountName").ToString)
                writer.WriteEndElement()
                writer.WriteStartElement("TransactionDescription")
                ' The description is trimmed when it is written, but the opening-balance checks
                ' below compare the untrimmed value, case-sensitively, with OPENING_BALANCE_TEXT.
                writer.WriteString(dr("TransactionDescription").ToString.Trim)
                writer.WriteEndElement()

                ' Opening balance rows leave out Name, TransactionID, SourceDocumentID and
                ' SourceType, keeping only the date, account, description and amounts.
                If Not dr("TransactionDescription").ToString.Equals(OPENING_BALANCE_TEXT) Then
                    writer.WriteStartElement("Name")
                    writer.WriteString(dr("Name").ToString)
                    writer.WriteEndElement()
                    writer.WriteStartElement("TransactionID")
                    writer.WriteString(dr("TransactionID").ToString.Trim)
                    writer.WriteEndElement()
                    writer.WriteStartElement("SourceDocumentID")
                    Dim DRdoc As String = dr("SourceDocumentIDDR").ToString.Trim
                    documentPart = dr("SourceDocumentIDCR").ToString.Trim
                    document = DRdoc
                    ' The debit-side and credit-side document ids are joined with a comma only
                    ' when both are non-empty: INV1 and PAY2 give INV1,PAY2, INV1 and an empty id
                    ' give INV1, and two empty ids give an empty element.
                    If document <> String.Empty AndAlso documentPart <> String.Empty Then
                        document = document & ","
                    End If
                    document += documentPart
                    writer.WriteString(document)
                    writer.WriteEndElement()
                    writer.WriteStartElement("SourceType")
                    writer.WriteString(dr("SourceType").ToString)
                    writer.WriteEndElement()
                End If

                writer.WriteStartElement("Debit")
                ' Opening balance rows report a zero debit; every other row uses its Debit value.
                amount = If(dr("TransactionDescription").ToString.Equals(OPENING_BALANCE_TEXT), 0, Convert.ToDecimal(dr("Debit")))
                ' Debit and Credit go through FormatDecimalAmount, like Balance.
                writer.WriteString(FormatDecimalAmount(amount))
                writer.WriteEndElement()

                writer.WriteStartElement("Credit")
                ' The same rule for the credit side: zero for opening balance rows, otherwise the
                ' row's Credit.
                amount = If(dr("TransactionDescription").ToString.Equals(OPENING_BALANCE_TEXT), 0, Convert.ToDecimal(dr("Credit")))
                writer.WriteString(FormatDecimalAmount(amount))
                writer.WriteEndElement()

                writer.WriteStartElement("Balance")
                ' Balance comes from the row on every line, opening balance rows included, so
                ' those rows still carry their opening amount here.
                writer.WriteString(FormatDecimalAmount(Convert.ToDecimal(dr("Balance"))))
                writer.WriteEndElement()
                writer.WriteEndElement()
            Next

            writer.WriteEndElement()

        End Sub

    End Class

End Namespace
