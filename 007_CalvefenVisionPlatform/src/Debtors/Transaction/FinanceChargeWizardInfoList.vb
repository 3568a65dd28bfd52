' Loads the rows a finance-charge wizard works on by running the [dr].[getFinanceChargeWizard]
' stored procedure and turning each returned row into a FinanceChargeWizardInfo. The procedure is
' filtered by customer, group, sort code, industry, territory and trading-terms lists, a
' transaction date, an age-balance value and a charge method. GetList goes through the CSLA data
' portal as a child fetch, which lands in Child_Fetch. NewList uses the same portal to give an
' empty list.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions

Namespace Debtors.Transaction

    <Serializable()> _
    Public Class FinanceChargeWizardInfoList
        Inherits CalvefenBusinessListBase(Of FinanceChargeWizardInfoList, FinanceChargeWizardInfo)

#Region " Constructors "

        ''' <summary>
        ''' Private so that instances come only from the factory methods through the data portal.
        ''' </summary>
        Private Sub New()

        End Sub

#End Region

#Region " Factory Methods "
        Public Shared Function GetList(ByVal transactionDate As Date, ByVal customers As String, ByVal groups As String, ByVal sortCodes As String, ByVal industries As String, ByVal territories As String, ByVal tradingTerms As String, ByVal ageBalance As Integer, ByVal FinanceChargeMethod As Integer) As FinanceChargeWizardInfoList
            ' FetchChild passes the arguments in this order to Child_Fetch, so both signatures
            ' must change together.
            Return DataPortal.FetchChild(Of FinanceChargeWizardInfoList)(transactionDate, customers, groups, sortCodes, industries, territories, tradingTerms, ageBalance, FinanceChargeMethod)
        End Function

        Friend Shared Function NewList() As FinanceChargeWizardInfoList
            Return DataPortal.CreateChild(Of FinanceChargeWizardInfoList)()
        End Function

#End Region

#Region " Server Side Data Access "

        Private Sub Child_Fetch(ByVal transactionDate As Date, ByVal customers As String, ByVal groups As String, ByVal sortCodes As String, ByVal industries As String, ByVal territories As String, ByVal tradingTerms As String, ByVal ageBalance As Integer, ByVal FinanceChargeMethod As Integer)
            ' Adding rows one by one would otherwise raise a list-changed notification per row;
            ' events are switched back on once loading ends.
            Me.RaiseListChangedEvents = False

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlCommand = cm.Connection.CreateCommand()

                    cmd.CommandType = CommandType.StoredProcedure

                    cmd.CommandText = "[dr].[getFinanceChargeWizard]"

                    ' Each filter string goes in as a table parameter through the platform
                    ' extension, not as a plain value.
                    cmd.Parameters.AddTableParameter("@CustomerId", customers)

                    cmd.Parameters.AddTableParameter("@GroupId", groups)

                    cmd.Parameters.AddTableParameter("@SortCodeId", sortCodes)

                    cmd.Parameters.AddTableParameter("@TerritoryId", territories)

                    cmd.Parameters.AddTableParameter("@IndustryId", industries)

                    cmd.Parameters.AddTableParameter("@TradingTermsId", tradingTerms)

                    ' The scalar parameters follow the table parameters; the procedure binds them
                    ' by name, so order here does not matter.
                    cmd.Parameters.AddWithValue("@TransactionDate", transactionDate)

                    cmd.Parameters.AddWithValue("@AgeBalance", ageBalance)

                    cmd.Parameters.AddWithValue("@FinanceChargeMethod", FinanceChargeMethod)

                    Using edr As New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader())
                        Do While edr.Read()
                            ' Each Read advances to the next row before GetObject builds an item
                            ' from the current row, so the list keeps the procedure's row order.
                            Me.Add(FinanceChargeWizardInfo.GetObject(edr))
                        Loop
                    End Using

                End Using
            End Using

            Me.RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

End Namespace
