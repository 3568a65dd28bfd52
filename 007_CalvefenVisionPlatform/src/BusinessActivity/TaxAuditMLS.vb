' Builds an XML tax audit file from the Company, Purchase, Supply and GLData tables in
' TaxAuditData and writes it to disk. OnExport opens one indented UTF-8 writer on the preview file
' name. It passes that writer in turn to the company, purchase, supply and ledger writers and then
' to the footer, so the sections appear inside the GSTAuditFile root in that fixed order. Each
' section writer skips its table entirely when the table has no rows, while the footer re-reads
' the same tables for counts and totals and is always written. The finished file goes to
' SaveExportFile only when the export is not a preview.
Option Explicit On

Imports System
Imports System.Xml
Imports Csla
Imports System.Linq

Namespace BusinessActivity

    ''' <summary>
    ''' MLS Tax Audit
    ''' </summary>
    <Serializable()> _
    Public Class TaxAuditMLS
        Inherits TaxAudit

        ''' <summary>
        ''' Relies wholly on the base constructor; this class holds no state of its own, and all
        ''' exported data is read from TaxAuditData.
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Handle post export activity
        ''' </summary>
        ''' <returns>The file name of the exported data.</returns>
        ''' <remarks>
        ''' XML format has already been built in the collection data, so create the XML string
        ''' from the dataset, then save it to the file.
        ''' </remarks>
        Public Overrides Function OnExport(ByVal previewOnly As Boolean) As String

            ' The file is always written to the preview file name first, whether or not this is a
            ' preview; a real export then hands that same path to SaveExportFile.
            Dim filename As String = FileNameForPreview
            ' Creating the writer opens the file; if this constructor throws, no file handle
            ' exists and the Finally below is never entered.
            Dim writer As New Xml.XmlTextWriter(filename, System.Text.Encoding.UTF8)
            Try

            ' Passing True writes the XML declaration with standalone set to yes.
            writer.WriteStartDocument(True)
            writer.Formatting = Xml.Formatting.Indented
            writer.Indentation = 2

            ' Element 1 - GSTAuditFile
            writer.WriteStartElement("GSTAuditFile")

            ' Each section method opens and closes its own elements, so the root element closed
            ' below balances them; reordering these calls changes the element order in the output
            ' file.
            DoCompanyInfo(writer, TaxAuditData.Tables("Company"))
            DoPurchaseLines(writer, TaxAuditData.Tables("Purchase"))
            DoSupplyLines(writer, TaxAuditData.Tables("Supply"))
            DoGLLines(writer, TaxAuditData.Tables("GLData"))
            DoFooter(writer)
            writer.WriteEndElement()

            writer.WriteEndDocument()
            Finally
            ' Closing in Finally releases the file if any row conversion throws part way; the
            ' exception then propagates, SaveExportFile is not reached and the written part stays
            ' at the preview path.
            writer.Close()
            End Try
            ' The returned name is the preview path in both cases; only a non-preview run also
            ' passes it to SaveExportFile.
            If Not previewOnly Then
                SaveExportFile(filename)
            End If
            Return filename
        End Function

        ''' <summary>
        ''' Output the company info
        ''' </summary>
        ''' <param name="writer">The XML text writer</param>
        ''' <param name="dt">The Company Datatable</param>
        Private Sub DoCompanyInfo(ByVal writer As XmlTextWriter, ByVal dt As DataTable)

            ' An empty Company table writes no Companies element at all, so the purchase section
            ' follows the root start directly.
            If dt.Rows.Count = 0 Then
                Exit Sub
            End If

            writer.WriteStartElement("Companies")
            ' One Company element wraps the whole loop, so every row's fields are written as
            ' children of that single element.
            writer.WriteStartElement("Company")
            For Each dr As DataRow In dt.Rows
                writer.WriteStartElement("BusinessName")
                ' ToString on a DBNull cell gives an empty string, so missing text values produce
                ' empty elements rather than errors.
                writer.WriteString(dr("CompanyName").ToString)
                writer.WriteEndElement()

                writer.WriteStartElement("BusinessRN")
                writer.WriteString(dr("CompanyNumber").ToString)
                writer.WriteEndElement()

                writer.WriteStartElement("GSTNumber")
                writer.WriteString(dr("TaxNumber").ToString)
                writer.WriteEndElement()

                writer.WriteStartElement("PeriodStart")
                ' Dates go through Convert.ToDateTime, so a DBNull or unparsable value here throws
                ' and ends the whole export; output uses a four-digit year, then two-digit month
                ' and day joined by hyphens.
                writer.WriteString(Convert.ToDateTime(dr("StartDate")).ToString("yyyy-MM-dd"))
                writer.WriteEndElement()

                writer.WriteStartElement("PeriodEnd")
                writer.WriteString(Convert.ToDateTime(dr("EndDate")).ToString("yyyy-MM-dd"))
                writer.WriteEndElement()

                writer.WriteStartElement("GAFCreationDate")
                ' The creation date is the current local date at export time, not a value from the
                ' table.
                writer.WriteString(DateTime.Now.ToString("yyyy-MM-dd"))
                writer.WriteEndElement()

                writer.WriteStartElement("ProductVersion")
                ' The version text joins a fixed product label with the running application's
                ' assembly version.
                writer.WriteString("Calvefen Vision " & Core.VersionDetails.ApplicationAssemblyVersion)
                writer.WriteEndElement()

                writer.WriteStartElement("GAFVersion")
                writer.WriteString("GAFv1.0.0")
                writer.WriteEndElement()

            Next dr

            writer.WriteEndElement() 'End company element
            writer.WriteEndElement() 'End companies element

        End Sub

        ''' <summary>
        ''' Export all purchase lines
        ''' </summary>
        ''' <param name="writer">The XML text writer</param>
        ''' <param name="dt">The Purchase Datatable</param>
        Private Sub DoPurchaseLines(ByVal writer As XmlTextWriter, ByVal dt As DataTable)

            ' An empty Purchase table writes no Purchases element, though the footer still reports
            ' a count of 0.
            If dt.Rows.Count = 0 Then
                Exit Sub
            End If

            ' Reassigned for every row; it decides whether that row's three foreign-currency
            ' elements carry real values.
            Dim isForeignDataMatch As Boolean = False

            writer.WriteStartElement("Purchases")
            For Each dr As DataRow In dt.Rows

                writer.WriteStartElement("Purchase")

                writer.WriteStartElement("SupplierName")
                writer.WriteString(dr("Name").ToString)
                writer.WriteEndElement()

                writer.WriteStartElement("SupplierBRN")
                writer.WriteString(dr("TaxNumber").ToString)
                writer.WriteEndElement()

                writer.WriteStartElement("InvoiceDate")
                writer.WriteString(Convert.ToDateTime(dr("TransactionDate")).ToString("yyyy-MM-dd"))
                writer.WriteEndElement()

                writer.WriteStartElement("InvoiceNumber")
                writer.WriteString(dr("TransactionNumber").ToString)
                writer.WriteEndElement()

                ' The import declaration element is always present and always written empty.
                writer.WriteStartElement("ImportDeclarationNo")
                writer.WriteString("")
                writer.WriteEndElement()

                writer.WriteStartElement("LineNumber")
                writer.WriteString(dr("LineId").ToString)
                writer.WriteEndElement()

                writer.WriteStartElement("ProductDescription")
                writer.WriteString(dr("LineDescription").ToString)
                writer.WriteEndElement()

                writer.WriteStartElement("PurchaseValueMYR")
                ' Table amounts include tax, so the net value is Total minus Tax: Total 110 and
                ' Tax 10 give a purchase value of 100 before formatting.
                writer.WriteString(FormatDecimalAmount(Convert.ToDecimal(dr("Total")) - Convert.ToDecimal(dr("Tax"))))
                writer.WriteEndElement()

                writer.WriteStartElement("GSTValueMYR")
                writer.WriteString(FormatDecimalAmount(Convert.ToDecimal(dr("Tax"))))
                writer.WriteEndElement()

                writer.WriteStartElement("TaxCode")
                writer.WriteString(dr("TaxCode").ToString)
                writer.WriteEndElement()

                ' A row is treated as local currency when its net local amount equals its net
                ' foreign amount. With Total 110, Tax 10, ForeignTotal 110 and ForeignTax 10, both
                ' nets are 100, so XXX, 0 and 0 are written. With ForeignTotal 55 and ForeignTax 5
                ' the nets are 100 and 50, so the row's CurrencyCode and the formatted values 50
                ' and 5 are written instead.
                isForeignDataMatch = (Convert.ToDecimal(dr("Total")) - Convert.ToDecimal(dr("Tax"))) = (Convert.ToDecimal(dr("ForeignTotal")) - Convert.ToDecimal(dr("ForeignTax")))

                writer.WriteStartElement("FCYCode")
                writer.WriteString(If(isForeignDataMatch, "XXX", dr("CurrencyCode").ToString))
                writer.WriteEndElement()

                writer.WriteStartElement("PurchaseFCY")
                ' The matched case writes the literal text 0 rather than a value passed through
                ' FormatDecimalAmount.
                writer.WriteString(If(isForeignDataMatch, "0", _
                                                          FormatDecimalAmount(Convert.ToDecimal(dr("ForeignTotal")) - Convert.ToDecimal(dr("ForeignTax")))))
                writer.WriteEndElement()

                writer.WriteStartElement("GSTFCY")
                writer.WriteString(If(isForeignDataMatch, "0", _
                                                          FormatDecimalAmount(Convert.ToDecimal(dr("ForeignTax")))))
                writer.WriteEndElement()

                writer.WriteEndElement() 'End of purchase

            Next dr

            writer.WriteEndElement() 'End of all purchases
        End Sub

        ''' <summary>
        ''' Export all supply lines
        ''' </summary>
        ''' <param name="writer">The XML text writer</param>
        ''' <param name="dt">The Supply Datatable</param>
        Private Sub DoSupplyLines(ByVal writer As XmlTextWriter, ByVal dt As DataTable)

            ' Follows DoPurchaseLines field for field, except that customer names replace supplier
            ' names, no import declaration element is written, and a Country element is added for
            ' foreign rows.
            If dt.Rows.Count = 0 Then
                Exit Sub
            End If

            Dim isForeignDataMatch As Boolean = False

            writer.WriteStartElement("Supplies")
            For Each dr As DataRow In dt.Rows

                writer.WriteStartElement("Supply")

                writer.WriteStartElement("CustomerName")
                writer.WriteString(dr("Name").ToString)
                writer.WriteEndElement()

                writer.WriteStartElement("CustomerBRN")
                writer.WriteString(dr("TaxNumber").ToString)
                writer.WriteEndElement()

                writer.WriteStartElement("InvoiceDate")
                writer.WriteString(Convert.ToDateTime(dr("TransactionDate")).ToString("yyyy-MM-dd"))
                writer.WriteEndElement()

                writer.WriteStartElement("InvoiceNumber")
                writer.WriteString(dr("TransactionNumber").ToString)
                writer.WriteEndElement()

                writer.WriteStartElement("LineNumber")
                writer.WriteString(dr("LineId").ToString)
                writer.WriteEndElement()

                writer.WriteStartElement("ProductDescription")
                writer.WriteString(dr("LineDescription").ToString)
                writer.WriteEndElement()

                writer.WriteStartElement("SupplyValueMYR")
                writer.WriteString(FormatDecimalAmount(Convert.ToDecimal(dr("Total")) - Convert.ToDecimal(dr("Tax"))))
                writer.WriteEndElement()

                writer.WriteStartElement("GSTValueMYR")
                writer.WriteString(FormatDecimalAmount(Convert.ToDecimal(dr("Tax"))))
                writer.WriteEndElement()

                writer.WriteStartElement("TaxCode")
                writer.WriteString(dr("TaxCode").ToString)
                writer.WriteEndElement()

                ' The same local-versus-foreign test as for purchases; it has to be computed here
                ' because Country is written only for foreign rows and comes before FCYCode.
                isForeignDataMatch = (Convert.ToDecimal(dr("Total")) - Convert.ToDecimal(dr("Tax"))) = (Convert.ToDecimal(dr("ForeignTotal")) - Convert.ToDecimal(dr("ForeignTax")))

                ' Add in the country when the foreign amounts differ
                If Not isForeignDataMatch Then

                    writer.WriteStartElement("Country")
                    ' PostalCountry is read only on this branch, so a table lacking that column
                    ' fails only when a foreign supply row is reached.
                    writer.WriteString(dr("PostalCountry").ToString)
                    writer.WriteEndElement()

                End If

                writer.WriteStartElement("FCYCode")
                writer.WriteString(If(isForeignDataMatch, "XXX", dr("CurrencyCode").ToString))
                writer.WriteEndElement()

                writer.WriteStartElement("SupplyFCY")
                writer.WriteString(If(isForeignDataMatch, "0", _
                                                          FormatDecimalAmount(Convert.ToDecimal(dr("ForeignTotal")) - Convert.ToDecimal(dr("ForeignTax")))))
                writer.WriteEndElement()

                writer.WriteStartElement("GSTFCY")
                writer.WriteString(If(isForeignDataMatch, "0", _
                                                          FormatDecimalAmount(Convert.ToDecimal(dr("ForeignTax")))))
                writer.WriteEndElement()

                writer.WriteEndElement() 'End of supply

            Next dr

            writer.WriteEndElement() 'End of all supplies
        End Sub

        ''' <summary>
        ''' Export the GL lines
        ''' </summary>
        ''' <param name="writer">The XML text writer</param>
        ''' <param name="dt">The GL Data table</param>
        Private Sub DoGLLines(ByVal writer As XmlTextWriter, ByVal dt As DataTable)

            ' No Ledger element is written for an empty GL table, though the footer still reports
            ' a count of 0.
            If dt.Rows.Count = 0 Then
                Exit Sub
            End If

            ' These are declared outside the loop, but each non-opening row fully reassigns them
            ' before use, so no value leaks from one row to the next.
            Dim sdCR As String = String.Empty
            Dim sourceDocumentId As String = String.Empty
            Dim sdAmount As Decimal = 0

            writer.WriteStartElement("Ledger")
            For Each dr As DataRow In dt.Rows

                writer.WriteStartElement("LedgerEntry")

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
                ' The description is trimmed for output, but the opening-balance tests below
                ' compare the untrimmed value.
                writer.WriteString(dr("TransactionDescription").ToString.Trim)
                writer.WriteEndElement()

                ' An opening balance entry carries no name, transaction or source document in the aue file.
                If Not dr("TransactionDescription").ToString.Equals(OPENING_BALANCE_TEXT) Then

                    writer.WriteStartElement("Name")
                    writer.WriteString(dr("Name").ToString)
                    writer.WriteEndElement()

                    writer.WriteStartElement("TransactionID")
                    writer.WriteString(dr("TransactionID").ToString.Trim)
                    writer.WriteEndElement()

                    writer.WriteStartElement("SourceDocumentID")
                    ' Debit and credit source document IDs are joined with a comma only when both
                    ' are non-empty: A1 and B2 give A1,B2, A1 with an empty credit gives A1, and
                    ' two empty IDs write an empty element.
                    Dim sdDR As String = dr("SourceDocumentIDDR").ToString.Trim
                    sdCR = dr("SourceDocumentIDCR").ToString.Trim
                    sourceDocumentId = sdDR
                    If sourceDocumentId <> String.Empty AndAlso sdCR <> String.Empty Then
                        sourceDocumentId &= ","
                    End If
                    sourceDocumentId &= sdCR
                    writer.WriteString(sourceDocumentId)
                    writer.WriteEndElement()

                    writer.WriteStartElement("SourceType")
                    writer.WriteString(dr("SourceType").ToString)
                    writer.WriteEndElement()

                End If

                writer.WriteStartElement("Debit")
                ' Opening-balance rows report zero debit and credit without reading those columns,
                ' while Balance below is still written from the row.
                sdAmount = If(dr("TransactionDescription").ToString.Equals(OPENING_BALANCE_TEXT), 0, Convert.ToDecimal(dr("Debit")))
                ' Formatted through FormatDecimalAmount, the same as the other amounts.
                writer.WriteString(FormatDecimalAmount(sdAmount))
                writer.WriteEndElement()

                writer.WriteStartElement("Credit")
                sdAmount = If(dr("TransactionDescription").ToString.Equals(OPENING_BALANCE_TEXT), 0, Convert.ToDecimal(dr("Credit")))
                writer.WriteString(FormatDecimalAmount(sdAmount))
                writer.WriteEndElement()

                writer.WriteStartElement("Balance")
                ' Balance is taken from the row as stored, not computed from the debits and
                ' credits written so far.
                writer.WriteString(FormatDecimalAmount(Convert.ToDecimal(dr("Balance"))))
                writer.WriteEndElement()

                writer.WriteEndElement() 'End of ledger entry
            Next dr

            writer.WriteEndElement() 'End of all ledger entries

        End Sub

        ''' <summary>
        ''' Do the footer info
        ''' </summary>
        ''' <param name="writer">The XML text writer</param>
        Private Sub DoFooter(ByVal writer As XmlTextWriter)

            ' Footer totals are recomputed from the tables rather than gathered by the section
            ' writers, so they are produced even when a section was skipped as empty.
            Dim amt As Decimal = 0

            writer.WriteStartElement("Footer")

            writer.WriteStartElement("TotalPurchaseCount")
            writer.WriteString(TaxAuditData.Tables("Purchase").Rows.Count.ToString)
            writer.WriteEndElement()

            writer.WriteStartElement("TotalPurchaseAmount")
            amt = 0
            ' The row-count guard is needed because DataTable.Compute with SUM over no rows
            ' returns DBNull, and Convert.ToDecimal throws on that; an empty table reports 0
            ' instead.
            If TaxAuditData.Tables("Purchase").Rows.Count <> 0 Then
                ' Subtracting the column sums gives the same net as adding each row's Total minus
                ' Tax: rows of 110/10 and 55/5 give 165 - 15 = 150, matching the per-row values
                ' 100 + 50.
                amt = Convert.ToDecimal(TaxAuditData.Tables("Purchase").Compute("SUM(Total)-SUM(Tax)", String.Empty))
            End If
            writer.WriteString(FormatDecimalAmount(amt))
            writer.WriteEndElement()

            writer.WriteStartElement("TotalPurchaseAmountGST")
            amt = 0
            If TaxAuditData.Tables("Purchase").Rows.Count <> 0 Then
                amt = Convert.ToDecimal(TaxAuditData.Tables("Purchase").Compute("SUM(Tax)", String.Empty))
            End If
            writer.WriteString(FormatDecimalAmount(amt))
            writer.WriteEndElement()

            writer.WriteStartElement("TotalSupplyCount")
            writer.WriteString(TaxAuditData.Tables("Supply").Rows.Count.ToString)
            writer.WriteEndElement()

            writer.WriteStartElement("TotalSupplyAmount")
            amt = 0
            If TaxAuditData.Tables("Supply").Rows.Count <> 0 Then
                amt = Convert.ToDecimal(TaxAuditData.Tables("Supply").Compute("SUM(Total)-SUM(Tax)", String.Empty))
            End If
            writer.WriteString(FormatDecimalAmount(amt))
            writer.WriteEndElement()

            writer.WriteStartElement("TotalSupplyAmountGST")
            amt = 0
            If TaxAuditData.Tables("Supply").Rows.Count <> 0 Then
                amt = Convert.ToDecimal(TaxAuditData.Tables("Supply").Compute("SUM(Tax)", String.Empty))
            End If
            writer.WriteString(FormatDecimalAmount(amt))
            writer.WriteEndElement()

            writer.WriteStartElement("TotalLedgerCount")
            writer.WriteString(TaxAuditData.Tables("GLData").Rows.Count.ToString)
            writer.WriteEndElement()

            writer.WriteStartElement("TotalLedgerDebit")
            amt = 0
            If TaxAuditData.Tables("GLData").Rows.Count <> 0 Then
                ' These sums use the raw Debit and Credit columns, so they include opening-balance
                ' rows whose entries DoGLLines wrote with zero amounts.
                amt = Convert.ToDecimal(TaxAuditData.Tables("GLData").Compute("SUM(Debit)", String.Empty))
            End If
            writer.WriteString(FormatDecimalAmount(amt))
            writer.WriteEndElement()

            writer.WriteStartElement("TotalLedgerCredit")
            amt = 0
            If TaxAuditData.Tables("GLData").Rows.Count <> 0 Then
                amt = Convert.ToDecimal(TaxAuditData.Tables("GLData").Compute("SUM(Credit)", String.Empty))
            End If
            writer.WriteString(FormatDecimalAmount(amt))
            writer.WriteEndElement()

            writer.WriteStartElement("TotalLedgerBalance")
            amt = 0
            If TaxAuditData.Tables("GLData").Rows.Count <> 0 Then
                ' The net ledger balance is total debits minus total credits: debits of 500 and
                ' credits of 320 give 180.
                amt = Convert.ToDecimal(TaxAuditData.Tables("GLData").Compute("SUM(Debit)-SUM(Credit)", String.Empty))
            End If
            writer.WriteString(FormatDecimalAmount(amt))
            writer.WriteEndElement()

            ' Closing the footer leaves only the root element open, which OnExport closes next.
            writer.WriteEndElement() 'End of footer

        End Sub

    End Class

End Namespace
