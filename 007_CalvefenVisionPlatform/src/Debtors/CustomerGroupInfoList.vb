' Loads every customer group, or only those modified on or after a given date, into a read-only
' list of CustomerGroupInfo items. One joined query supplies each group with its currency code and
' description, and each reader row becomes one child item.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla
Imports Csla.Data
Imports System.ComponentModel.DataAnnotations

Namespace Debtors
<Serializable()> _
Public Class CustomerGroupInfoList
    Inherits CalvefenReadOnlyListBase(Of CustomerGroupInfoList, CustomerGroupInfo)

#Region "Authorization Rules"
#End Region

#Region "Validation Rules"
#End Region

#Region "Business Methods"
#End Region

#Region "Factory Methods"
    Private Sub New()
        MyBase.New()
    End Sub
    Private Overloads Sub DataPortal_Fetch()
        ' The parameterless fetch passes a null date, which means no date filter, so the whole
        ' table is read.
        DataPortal_Fetch(New SingleCriteria(Of CustomerGroupInfoList, Date?)(Nothing))
    End Sub

    Private Overloads Sub DataPortal_Fetch(criteria as SingleCriteria(of CustomerGroupInfoList, Date?))


        ' The list is unlocked so Add works, and change events are muted while loading. Both
        ' settings are restored after the reader is exhausted.
        IsReadOnly = False
        RaiseListChangedEvents = False
        Using cnManager = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
            Using Command = cnManager.Connection.CreateCommand()
                Command.CommandType = CommandType.Text
                ' The left outer join keeps groups whose CurrencyId has no currency row. For those
                ' groups, CurrencyCode and CurrencyDescription come back null and are read only
                ' when CurrencyId is positive. With no ORDER BY, the row order is whatever the
                ' database returns.
                Command.CommandText = String.Format("SELECT S.{0}, S.{1}, S.{2}, S.{3}, S.{4}, C.{5} AS CurrencyCode, C.{6} AS CurrencyDescription " & _
                        "FROM {7} S LEFT OUTER JOIN {8} C ON C.{9} = S.{4} ",
                        "CustomerGroupId", "Code", "Description",
                        "IsActive", "CurrencyId",
                        "Code", "Description",
                        "[dr].[CustomerGroup]", "[gl].[Currency]", "CurrencyId")
                If criteria.Value.HasValue Then
                    ' The filter is appended after the join's trailing space, giving for example
                    ' "... ON C.CurrencyId = S.CurrencyId  WHERE S.LastModifiedOn >=
                    ' @LastRetrievalDate".
                    Command.CommandText &= String.Format(" WHERE S.{0} >= @LastRetrievalDate", "LastModifiedOn")
                    Command.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                End If
                Using dr As New ExtendedSafeDataReader(Command.ExecuteReader)
                    Do While dr.Read
                        Me.Add(CustomerGroupInfo.GetObject(dr))
                    Loop
                End Using
            End Using
        End Using
        ' Locks the list again and re-enables change events once every row has been added.
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub

#End Region


End Class
End Namespace
