' Builds a read-only list of quick-search results by running every active search definition the
' current user may use and collecting the rows each one returns. A caller starts it with
' GetListAsync, which hands the raw criteria string to DataPortal_Fetch. That method first splits
' off an optional "TERM:" prefix. It then reads the definitions joined to their object or
' transaction type names. For each definition that passes the permission and term filters, it runs
' that definition's own SQL with the remaining criteria. Each result row is kept only if its type
' is permitted and CheckIdCodeAndDescription accepts it.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Common.Enquiry

    ''' <summary>
    ''' Read only collection that manages the retrieval of quick searching criteria from the database 
    ''' </summary>
    ''' <remarks>The criteria structure is defined by 4 main constraints.
    ''' 1 - ObjectType to activate search;
    ''' 2 - Search criteria ;
    ''' 3 - The query to execute ;
    ''' 4 - Primary Key Return ;</remarks>
    ''' 
    <Serializable()> _
    Public Class QuickSearchInfoList
        Inherits CalvefenReadOnlyListBase(Of QuickSearchInfoList, QuickSearchInfo)

#Region " Business Methods "

#End Region

#Region " Authorization Computations "

    ''' <summary>
    ''' Private so instances come only through the data portal.
    ''' </summary>
    Private Sub New()
      'require use of factory methods
    End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Starts an asynchronous fetch; the list, or the error, reaches the caller through the
        ''' callback's DataPortalResult rather than a return value.
        ''' </summary>
        Public Shared Sub GetListAsync(ByVal criteria As String, _
         ByVal callback As EventHandler(Of DataPortalResult(Of QuickSearchInfoList)))
            DataPortal.BeginFetch(Of QuickSearchInfoList)(criteria, _
              callback)
        End Sub

        ''' <summary>
        ''' A result row can become a QuickSearchInfo only if the search query returned all three of
        ''' the Id, Code and Description columns; rows from queries lacking any of them are dropped.
        ''' </summary>
        Public Function CheckIdCodeAndDescription(ByVal qsr As ExtendedSafeDataReader) As Boolean

            Return qsr.HasField("Id") AndAlso qsr.HasField("Code") AndAlso qsr.HasField("Description")

        End Function

        ''' <summary>
        ''' Return collection of quick searches matching the criteria specified
        ''' </summary>
        ''' <param name="criteria">Search criteria passed from the find control</param>
        ''' <remarks>
        ''' Adjusted to ensure the Company connection manager is used
        ''' Introduced use of transaction isolation level parameter
        ''' </remarks>
        <Transactional(TransactionalTypes.TransactionScope, TransactionIsolationLevel.ReadCommitted)> _
        Private Sub DataPortal_Fetch(ByVal criteria As String)

            ' Holds the optional prefix term, such as "CUST" from "CUST:smi*"; it stays empty when
            ' the criteria has no prefix.
            Dim strSearchTerm As String = String.Empty

            ' Turns user wildcards into SQL wildcards before anything else, so "CUST:smi*" becomes
            ' "CUST:smi%".
            criteria = criteria.Replace("*", "%")

            ' Matches one or more word characters followed by a colon, only at the very start of
            ' the criteria.
            Dim re As New Text.RegularExpressions.Regex("^\w+:", Text.RegularExpressions.RegexOptions.IgnoreCase Or Text.RegularExpressions.RegexOptions.Singleline)
            Dim m As Text.RegularExpressions.Match = re.Match(criteria)


            ' With a prefix, "CUST:smi%" yields the term "CUST" and leaves "smi%" as the criteria
            ' passed to each query; without one the whole string is the criteria.
            If m.Success Then
                strSearchTerm = m.Value.Replace(":", "")
                criteria = re.Replace(criteria, String.Empty)

            Else
                strSearchTerm = String.Empty

            End If

            ' Only used to check that a BATCHNO search carries a whole number, so "BATCHNO:123"
            ' passes and "BATCHNO:12a" throws before any query runs.
            Dim batchNumber As Int32 = -1

            If strSearchTerm.Equals("BATCHNO", StringComparison.CurrentCultureIgnoreCase) AndAlso Not Int32.TryParse(criteria, batchNumber) Then
                Throw New InvalidCastException("Unable to convert search criteria into a batch number")
            End If

            ' The list is opened for adding and change events are muted while it loads; both are
            ' switched back at the end of the method.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using manager As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using command As SqlClient.SqlCommand = manager.Connection.CreateCommand
                    command.CommandType = System.Data.CommandType.Text
                    ' Selects every active search definition. COALESCE returns the object type
                    ' name when the definition has one and otherwise the transaction type name,
                    ' under the single column ObjectTypeFullName.
                    command.CommandText = String.Format("SELECT QS.*,
                                     COALESCE(OT.{0},
                                              TT.{1}) AS {2}
                                FROM {3} QS
                                LEFT OUTER JOIN {4} OT
                                  ON QS.{5} = OT.{6}
                                LEFT OUTER JOIN {7} TT
                                  ON QS.{8} = TT.{9}
                                                                                                              WHERE QS.{10} = 1",
                                                        "ObjectTypeFullName",
                                                        "TransactionTypeFullName",
                                                        "ObjectTypeFullName",
                                                        "[admin].[QuickSearch]",
                                                        "[core].[ObjectType]",
                                                        "ObjectTypeId",
                                                        "ObjectTypeId",
                                                        "[core].[TransactionType]",
                                                        "TransactionTypeId",
                                                        "TransactionTypeId",
                                                        "IsActive")
                    ' Allows the definition query up to 300 seconds.
                    command.CommandTimeout = 300

                    Using edr As New ExtendedSafeDataReader(command.ExecuteReader)

                        While edr.Read
                            ' StandardSearchTerm is a comma-separated list of the prefixes that
                            ' select this definition; entries are split but not trimmed.
                            Dim searchTerms = edr.GetString("StandardSearchTerm").Split(",").ToList
                            Dim strObjectTypeFullName = edr.GetString("ObjectTypeFullName")

                            ' A definition with no type name is open to everyone; otherwise the
                            ' user needs access or edit rights on that type.
                            If String.IsNullOrEmpty(strObjectTypeFullName) OrElse Security.Principal.CurrentPrincipal.CanAccessObject(strObjectTypeFullName) OrElse Security.Principal.CurrentPrincipal.CanEditObject(strObjectTypeFullName) Then

                                ' With a term, only definitions listing that term run, whatever
                                ' their TermSearchOnly flag. With no term, definitions marked
                                ' TermSearchOnly are skipped and all others run.
                                If Not String.IsNullOrWhiteSpace(strSearchTerm) OrElse edr.GetBoolean("TermSearchOnly") Then


                                    If String.IsNullOrWhiteSpace(strSearchTerm) Then
                                        ' exit
                                        Continue While
                                    ElseIf searchTerms.Any(Function(o As String) o.Equals(strSearchTerm, StringComparison.CurrentCultureIgnoreCase)) Then
                                        ' keep going
                                    Else
                                        ' exit
                                        Continue While
                                    End If

                                End If

                                Using cmd As SqlClient.SqlCommand = manager.Connection.CreateCommand
                                    cmd.CommandType = System.Data.CommandType.Text
                                    ' Each definition supplies its own SQL, which receives the
                                    ' criteria left after the prefix was removed as
                                    ' @SearchCriteria.
                                    cmd.CommandText = edr.GetString("StandardSearchQuery")
                                    cmd.Parameters.AddWithValue("@SearchCriteria", criteria)


                                    Using edr2 As New ExtendedSafeDataReader(cmd.ExecuteReader)

                                        While edr2.Read

                                            Dim type As String = ""

                                            ' The transaction type column wins when a result row
                                            ' has both; if neither column exists, the type stays
                                            ' empty and the row is not restricted.
                                            If edr2.HasField("TransactionTypeFullName") Then
                                                type = edr2.GetString("TransactionTypeFullName")
                                            ElseIf edr2.HasField("ObjectTypeFullName") Then
                                                type = edr2.GetString("ObjectTypeFullName")
                                            End If

                                            'if there is an object/transaction type specified for a search but there is an error in this field, we dont want to display ANY results
                                            If String.IsNullOrEmpty(type) OrElse Security.Principal.CurrentPrincipal.CanAccessObject(type) OrElse Security.Principal.CurrentPrincipal.CanEditObject(type) Then
                                                If (CheckIdCodeAndDescription(edr2)) Then
                                                    ' Both readers are passed so the item can combine
                                                    ' the definition row with the result row.
                                                    Me.Add(QuickSearchInfo.GetObject(edr, edr2))
                                                End If
                                            End If
                                        End While

                                    End Using

                                End Using

                            End If
                        End While

                    End Using

                End Using

            End Using
            ' Restores the read-only state and change events suspended before loading.
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub

#End Region

    End Class
End Namespace
