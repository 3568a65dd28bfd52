Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Transactions

Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.GeneralLedger.Finance
Imports Calvefen.Vision.Platform.Core.Messaging
Imports System.Data.SqlClient
Imports System.Xml.Linq
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.GeneralLedger

Namespace RENBEVIK

    <Serializable()> _
    Public Class SaleList
        Inherits CalvefenBusinessListBase(Of SaleList, Sale)

#Region " Properties and Methods "

#Region " Parent Reference "

        ''' <summary>
        ''' TryCast makes this Nothing when the list's parent is not a TransactionImport, rather
        ''' than throwing.
        ''' </summary>
        Public ReadOnly Property RootParent() As TransactionImport
            Get
                Return TryCast(Me.Parent, TransactionImport)
            End Get
        End Property

#End Region

#Region " Collect Invalid Values And Dates "

        ''' <summary>
        ''' An empty string from GetInvalidDate means the sale's date is valid, so it is skipped.
        ''' Distinct collapses repeats, so three sales sharing one bad date give a single entry.
        ''' </summary>
        Public Function GetInvalidDates() As IEnumerable(Of String)
            Return (From obj In Me Where obj.GetInvalidDate <> "" Select obj.GetInvalidDate).Distinct
        End Function

        Public Function GetInvalidJournalNumbers() As IEnumerable(Of String)
            Return (From obj In Me Where obj.GetInvalidJournalNumber <> "" Select obj.GetInvalidJournalNumber).Distinct
        End Function

        ''' <summary>
        ''' Union both accumulates and removes duplicates across sales. The chain is lazy and is
        ''' evaluated only when the caller enumerates it. An empty list returns an empty sequence.
        ''' </summary>
        Public Function GetInvalidAccounts() As IEnumerable(Of String)
            Dim result As IEnumerable(Of String) = New List(Of String)
            Me.ToList.ForEach(Sub(obj) result = result.Union(obj.GetInvalidAccounts))
            Return result
        End Function

        ''' <summary>
        ''' Built the same way as GetInvalidAccounts: a lazy, de-duplicated union of every sale's
        ''' invalid tax codes.
        ''' </summary>
        Public Function GetInvalidTaxCodes() As IEnumerable(Of String)
            Dim result As IEnumerable(Of String) = New List(Of String)
            Me.ToList.ForEach(Sub(obj) result = result.Union(obj.GetInvalidTaxCodes))
            Return result
        End Function

#End Region

#End Region

#Region " Factory Methods "

        Private Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Runs Child_Fetch with the import, which supplies the files and the defaults that decide
        ''' whether sales are read.
        ''' </summary>
        Friend Shared Function GetList(Import As TransactionImport) As SaleList
            Return DataPortal.FetchChild(Of SaleList)(Import)
        End Function

#End Region

#Region " Data Access "

        Private Sub Child_Fetch(Import As TransactionImport)

            ' When ImportSalesJournals is off, the list stays empty and no rules are checked.
            If Import.Defaults.ImportSalesJournals Then
                ' Change notifications are suppressed during the bulk adds and turned back on once
                ' every sale has been validated.
                Me.RaiseListChangedEvents = False

                For Each importFile In Import.FilesToImport
                    Dim document As XDocument = XDocument.Load(importFile.File)

                    ' A missing DATE_FORMAT attribute yields Nothing, which is passed on to
                    ' Sale.GetObject unchanged.
                    Dim dateFormatElement = document.<HOFILE>.@DATE_FORMAT

                    ' Converts the file's pattern to a .NET format: "DD/MM/CCYY" becomes
                    ' "dd/mm/ccyy" after lowering, "dd/mm/yyyy" after c→y, and "dd/MM/yyyy" after
                    ' m→M. Upper-case M is needed because lower-case m means minutes in .NET.
                    Dim dateFormat As String = If(dateFormatElement Is Nothing, Nothing,
                                                  dateFormatElement.Trim.ToLower.Replace("c", "y").Replace("m", "M"))
                    ' Only TRANSACTION elements with one of these three appn_cd values count as
                    ' sales. They are grouped by dt_of_csh, so each distinct date becomes one
                    ' Sale.
                    Dim transact = document.<HOFILE>.<TRANSACTION>
                    Dim sales = transact.Where(Function(obj) obj.@appn_cd = "CSM01200" OrElse
                                                             obj.@appn_cd = "CSMA2510" OrElse
                                                             obj.@appn_cd = "CSMA2511")
                    Dim groupedSales = sales.GroupBy(Function(taxRec) taxRec.@dt_of_csh)

                    'Create a list of Sales
                    For Each grouping In groupedSales
                        Dim key = grouping.Key

                        ' The CSMA1001 records are matched by plain string equality between
                        ' str_busn_dt and the group's dt_of_csh. Both attributes must therefore be
                        ' written identically in the file to pair up.
                        Dim dbSales = document.<HOFILE>.<TRANSACTION>.Where(
                        Function(obj) obj.@appn_cd = "CSMA1001" AndAlso obj.@str_busn_dt = key)

                        ' Each Sale is built from the group's records, the matching CSMA1001
                        ' records and the converted date format.
                        Dim importedSale = Sale.GetObject(Import, grouping, dbSales, dateFormat)
                        'Imported sales can contain only header information which are unable to be imported because no lines were assigned to the record
                        'The header information will appear as a forwarded/unapplied balance
                        If importedSale.Lines.Count > 0 Then Me.Add(importedSale)
                    Next
                Next
                'Validate Each Item
                Me.ToList.ForEach(Sub(obj) obj.CheckRules("TransactionNumber")) 'Property name must be accessable from inheriting JournalBase object
                ' Re-enables notifications. Everything added above was raised silently, so bound
                ' views need a reset to show it.
                Me.RaiseListChangedEvents = True
            End If
        End Sub

#End Region

    End Class

End Namespace
