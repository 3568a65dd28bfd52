' Read-only list of non-base currencies with their rates, symbols and rounding, loaded from
' [gl].[Currency] in one pass. The parameterless fetch forwards a Nothing date, so the full set is
' loaded. A date limits the rows to those modified on or after it. Each row becomes a CurrencyInfo
' built from the open reader.
Imports System
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Data
Imports System.Data.SqlClient

Namespace Common

    <Serializable()> _
    Public NotInheritable Class CurrencyInfoList
        Inherits CalvefenReadOnlyListBase(Of CurrencyInfoList, CurrencyInfo)


#Region " Business Methods "


#End Region

#Region " Constructors "


        Private Sub New()

            ' Use Factory Methods to create


        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Nothing as the date means no LastModifiedOn filter is appended, so every non-base
        ''' currency is returned.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch()

            DataPortal_Fetch(New SingleCriteria(Of CurrencyInfoList, Nullable(Of DateTime))(Nothing))

        End Sub

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of CurrencyInfoList, Nullable(Of DateTime)))


            ' Unlocks the list so Add works, and silences list-changed events while rows load;
            ' both are set back after the reader closes.
            Me.IsReadOnly = False
            RaiseListChangedEvents = False

            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    ' Expands to SELECT CurrencyId, Code, Description, Symbol, Decimals, IsActive,
                    ' BuyRate, SellRate, CashRounding FROM [gl].[Currency] WHERE IsBase = 0.
                    ' IsBase is filtered on but not selected, and the column list skips
                    ' placeholders {8} and {9}.
                    cmd.CommandText = String.Format("SELECT {0}, {1}, {2}, {3}, {4}, {5}, {6}, {7}, {10} " & _
                                                    "FROM {9} WHERE {8} = 0", "CurrencyId", "Code", "Description", "Symbol", _
                                                                         "Decimals", "IsActive", "BuyRate", "SellRate",
                                                                         "IsBase", "[gl].[Currency]", "CashRounding")

                    ' With a date, the AND narrows the existing IsBase filter, and the value is
                    ' bound as a parameter rather than formatted into the text.
                    If criteria.Value.HasValue Then
                        cmd.CommandText &= String.Format(" AND {0} >= @LastRetrievalDate", "LastModifiedOn")
                        cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader())
                        While dr.Read()
                            Me.Add(CurrencyInfo.GetObject(dr))
                        End While
                    End Using

                End Using
            End Using

            ' Locks the list again so callers cannot add or remove items.
            Me.IsReadOnly = True
            RaiseListChangedEvents = True


        End Sub

#End Region

    End Class

End Namespace
