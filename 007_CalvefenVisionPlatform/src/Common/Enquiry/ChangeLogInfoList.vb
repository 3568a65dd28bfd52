' Builds an HTML change history for one record. A subclass names the record kind through LogType,
' GetList fetches the rows through the CSLA data portal, and DataPortal_Fetch runs the matching
' stored procedure to load the change rows and an optional note about when the log was cleared.
' GetLog then makes four passes over the loaded rows, one per group of update-type codes, and each
' pass turns consecutive rows into HTML blocks held in one dictionary keyed by ChangeTime. The
' helpers share a StringBuilder that holds the block being built, and it must be cleared after
' each block is stored. Finally the blocks are joined in ascending or descending time order, and
' ChangeLog always asks for descending.
Imports System.Text
Imports System.Collections.Generic
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Extensions

Namespace Common.Enquiry

    ''' <summary>
    ''' Serializable so the list can be serialized, as the data portal may need. T is the concrete
    ''' subclass itself, which lets the shared GetList return that subclass type, while each
    ''' subclass supplies LogType.
    ''' </summary>
    <Serializable()> _
    Public MustInherit Class ChangeLogInfoList(Of T As ChangeLogInfoList(Of T))
        Inherits Core.CalvefenReadOnlyListBase(Of T, ChangeLogInfo)
        Implements IChangeLogHistory

        ''' <summary>
        ''' Selects which stored procedure DataPortal_Fetch runs; a subclass returns one member
        ''' through LogType.
        ''' </summary>
        Public Enum ChangeLogTypes
            Customer = 1
            Supplier = 2
            Product = 3
            Account = 4
            Job = 5
            StructuredProduct = 6
            Project = 7
            FixedAsset = 8
            ServiceItem = 9
            ServiceRequest = 10
            Campaign = 11
            ServiceModel = 12
        End Enum

        ''' <summary>
        ''' Passed to GetLog to choose whether the finished blocks come out oldest first or newest
        ''' first.
        ''' </summary>
        Public Enum ChangeLogOrder
            Ascending = 1
            Descending = 2
        End Enum

        ''' <summary>
        ''' Read in DataPortal_Fetch to pick the stored procedure, so the value comes from the
        ''' concrete subclass at fetch time.
        ''' </summary>
        Protected MustOverride ReadOnly Property LogType() As ChangeLogTypes

        Public Const ChangeTypeConversion As String = "C"
        Public Const ChangeTypeSystem As String = "S"
        Public Const ChangeTypePlatform As String = "P"
        Public Const ChangeTypeMassUpdate As String = "M"
        Public Const ChangeTypeImport As String = "I"
        Public Const ChangeTypeExternal As String = "E"

        ''' <summary>
        ''' Holds the HTML notice built in DataPortal_Fetch from the second result set. It stays
        ''' Nothing when the procedure returns no second result set, and it is an empty string when
        ''' one is returned but no row in it qualifies.
        ''' </summary>
        Public ReadOnly Property ClearChangeLogHistory As String Implements IChangeLogHistory.ClearChangeLogHistory
            Get
                Return _ClearChangeLogHistory
            End Get
        End Property
        Private _ClearChangeLogHistory As String

        ''' <summary>
        ''' Rebuilds the HTML on every read by calling GetLog newest first; nothing is cached.
        ''' </summary>
        Public ReadOnly Property ChangeLog() As String Implements IChangeLogHistory.ChangeLog
            Get
                Return GetLog(ChangeLogOrder.Descending)

            End Get
        End Property

        ''' <summary>
        ''' Instances are made by the data portal when GetList fetches, and the data portal then
        ''' fills them through DataPortal_Fetch.
        ''' </summary>
        Protected Sub New()
            ' Prevent Direct Creation
        End Sub

        ''' <summary>
        ''' Gets the List of ChangeLogs
        ''' </summary>
        Public Overloads Shared Function GetList(Id As Integer) As T
            ' Insert authorization here
            If Not CanAccess() Then
                ' Raised before any database work when the CanAccess check fails, so the caller
                ' gets the exception instead of a list.
                Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Add", GetType(T).Name))
            End If
            ' The SingleCriteria wrapping Id makes the data portal create a T and call its
            ' DataPortal_Fetch overload for that criteria type, which sends the value to the
            ' stored procedure as @PKValue.
            Return DataPortal.Fetch(Of T)(New Csla.SingleCriteria(Of T, Integer)(Id))
        End Function

        ''' <summary>
        ''' Builds the full HTML history in four passes that share one StringBuilder, one stack and
        ''' one dictionary. Each pass writes blocks into Log keyed by ChangeTime, and after every
        ''' pass the stack and builder are cleared so a half-built block cannot leak into the next
        ''' pass. Because Log.Add rejects a repeated key, the first block stored for a given time is
        ''' kept, so an earlier pass takes precedence over a later one with the same ChangeTime.
        ''' </summary>
        Public Function GetLog(Order As ChangeLogOrder) As String
            Dim LogStrings As New List(Of String)
            Dim sbTmp As StringBuilder
            ' Holds the chain of rows for the current pass; only its top is ever read, as the
            ' previous row.
            Dim s As Stack(Of ChangeLogInfo)
            ' Keying by time is what lets the blocks from the four passes merge into one timeline
            ' at the end.
            Dim Log As Dictionary(Of Date, String) ' Create a Log for Dates and Strings

            s = New Stack(Of ChangeLogInfo)
            Log = New Dictionary(Of Date, String)
            sbTmp = New StringBuilder
            ' Enumerable.OrderBy is a stable sort, so the last OrderBy sets ChangeTime order and
            ' rows sharing a ChangeTime keep the PKValue order from the earlier sorts. Rows with
            ' the same time and key therefore arrive together, which AddLine relies on to group
            ' them under one heading.
            For Each r As ChangeLogInfo In Me.Where(Function(o) ((o.UpdateType.Equals(ChangeTypePlatform) OrElse o.UpdateType.Equals(ChangeTypeSystem)) OrElse o.UpdateType.Equals(ChangeTypeImport))).OrderBy(Function(o) o.PKValue).OrderBy(Function(o) o.PKValue).OrderBy(Function(o) o.ChangeTime)
                ' AddLine is called before the stack changes, so it compares the current row with
                ' the row before it.
                If s.Count > 0 Then
                    AddLine(r, s.Peek, sbTmp, Log)
                    ' The stack grows only when the level rises. On a drop in level, or on a new
                    ' time or key at the same level, the top is replaced rather than the stack
                    ' unwound. For example, levels 0, 1, 2, 1 leave three entries with the last
                    ' row on top. If level, time and key all match, the earlier row stays on top
                    ' and is compared with the next row instead.
                    If s.Peek.Level < r.Level Then
                        s.Push(r)
                    ElseIf s.Peek.Level > r.Level Then
                        s.Pop()
                        s.Push(r)
                    ElseIf s.Peek.ChangeTime <> r.ChangeTime OrElse s.Peek.PKValue <> r.PKValue Then
                        s.Pop()
                        s.Push(r)
                    End If
                Else
                    ' On the first row of the pass, the block header is written and AddLine is
                    ' then called with the row as its own previous row. No new block starts, and
                    ' for a "U" row that is not an import the field change is still written, so
                    ' the first change appears under the header.
                    s.Push(r)
                    StartBlock(r, sbTmp, Log)
                    AddLine(r, s.Peek, sbTmp, Log)
                End If
            Next
            ' Passing Nothing makes AddLine write the closing tags and store the last block under
            ' the top row's ChangeTime; without this call the final block would never reach Log.
            If s.Count > 0 Then AddLine(Nothing, s.Peek, sbTmp, Log)
            ' Resetting the shared stack and builder lets the next pass start its own blocks.
            s.Clear()
            sbTmp.Clear()

            'Code for Tabular Mass Updates
            For Each r As ChangeLogInfo In Me.Where(Function(o) (o.UpdateType.Equals(ChangeTypeMassUpdate))).OrderBy(Function(o) o.PKValue).OrderBy(Function(o) o.ChangeTime)
                ' Mass-update rows are not grouped: AddMULine writes and stores a complete block
                ' for each row, so this pass needs no stack and no closing call.
                AddMULine(r, sbTmp, Log)
            Next
            s.Clear()
            sbTmp.Clear()

            'Code for ChangeLog Details only
            For Each r As ChangeLogInfo In Me.Where(Function(o) (o.UpdateType.Equals(ChangeTypeExternal))).OrderBy(Function(o) o.PKValue).OrderBy(Function(o) o.ChangeTime)
                ' Same stack walk as the first pass, but through the External helpers. These wrap
                ' each block in a red font and start a new block only when ChangeTime changes.
                If s.Count > 0 Then
                    ExternalAddLine(r, s.Peek, sbTmp, Log)
                    If s.Peek.Level < r.Level Then
                        s.Push(r)
                    ElseIf s.Peek.Level > r.Level Then
                        s.Pop()
                        s.Push(r)
                    ElseIf s.Peek.ChangeTime <> r.ChangeTime OrElse s.Peek.PKValue <> r.PKValue Then
                        s.Pop()
                        s.Push(r)
                    End If
                Else
                    s.Push(r)
                    ExternalStartBlock(r, sbTmp, Log)
                    ExternalAddLine(r, s.Peek, sbTmp, Log)
                End If
            Next
            ' Closes and stores the last red block, as the first pass does.
            If s.Count > 0 Then ExternalAddLine(Nothing, s.Peek, sbTmp, Log)
            s.Clear()
            sbTmp.Clear()


            'Code for Conversion type logs
            For Each r As ChangeLogInfo In Me.Where(Function(o) (o.UpdateType.Equals(ChangeTypeConversion))).OrderBy(Function(o) o.ChangeTime)
                If s.Count > 0 Then
                    AddLine(r, s.Peek, sbTmp, Log)
                    If s.Peek.Level < r.Level Then
                        s.Push(r)
                    ElseIf s.Peek.Level > r.Level Then
                        s.Pop()
                        s.Push(r)
                    ElseIf s.Peek.ChangeTime <> r.ChangeTime OrElse s.Peek.PKValue <> r.PKValue Then
                        s.Pop()
                        s.Push(r)
                    End If
                Else
                    s.Push(r)
                    StartBlock(r, sbTmp, Log)
                    AddLine(r, s.Peek, sbTmp, Log)
                End If
            Next
            If s.Count > 0 Then AddLine(Nothing, s.Peek, sbTmp, Log)
            s.Clear()
            sbTmp.Clear()

            ' The blocks are put in time order by sorting on the Date key, and each one is
            ' followed by a line break from AppendLine.
            If Order = ChangeLogOrder.Ascending Then
                For Each kvp As KeyValuePair(Of Date, String) In Log.OrderBy(Function(o) o.Key)
                    sbTmp.AppendLine(kvp.Value)
                Next
            Else
                For Each kvp As KeyValuePair(Of Date, String) In Log.OrderByDescending(Function(o) o.Key)
                    sbTmp.AppendLine(kvp.Value)
                Next
            End If

            ' Returns an empty string when no row matched any of the four passes.
            Return sbTmp.ToString
        End Function

        ''' <summary>
        ''' Every text value from a row passes through here before it is placed in the HTML.
        ''' Convert.ToString turns Nothing into an empty string, and HtmlEncode escapes characters
        ''' such as angle brackets and ampersands so row data shows as text rather than markup.
        ''' </summary>
        Private Shared Function HtmlText(ByVal value As Object) As String
            Return System.Net.WebUtility.HtmlEncode(Convert.ToString(value))
        End Function

        ''' <summary>
        ''' Renders one mass-update row as a whole paragraph and stores it at once. GetLog only
        ''' passes M rows here, so the heading is green.
        ''' </summary>
        Private Sub AddMULine(ByVal NextLine As ChangeLogInfo, ByVal sbTmp As StringBuilder, ByVal Log As Dictionary(Of Date, String))
            Dim FontColor As String = "Black"
            Select Case NextLine.UpdateType
                Case ChangeTypeExternal
                    FontColor = "Red"
                Case ChangeTypeMassUpdate
                    FontColor = "Green"
                Case ChangeTypeImport
                    FontColor = "Blue"

            End Select
            sbTmp.AppendLine(String.Format("<P><FONT COLOR='{4}'><B>On {0} at {1} changes were made by {2} on {3}</B></FONT>", NextLine.ChangeTime.ToLongDateString, NextLine.ChangeTime.ToLongTimeString, HtmlText(NextLine.ChangedBy), HtmlText(NextLine.MachineName), FontColor))
            ' When Field matches one of the listed entity names, as tested by the Equals overload
            ' taking a flag and a name list, only the heading is kept and the paragraph is closed
            ' with no details.
            If NextLine.UpdateType.Equals(ChangeTypeMassUpdate) AndAlso NextLine.Field.Equals(True, "Supplier", "Product", "Account", "Customer", "ProductPrice", "Job", "Project", "Fixed Asset") Then
                sbTmp.AppendLine("</P></BR>")
            Else
                ' Level 0 rows list the field change straight under the heading. Deeper rows first
                ' name the object type and the parent, using the code with the description in
                ' brackets when both are present, or whichever one is not blank.
                If NextLine.Level > 0 Then
                    sbTmp.AppendLine(String.Format("</BR><B>{0}</B><UL>", NextLine.ObjectType.ToFriendlyName))
                    If String.IsNullOrWhiteSpace(NextLine.ParentCode) Then
                        sbTmp.AppendLine(String.Format("</BR><B>Change(s) {0}</B>", HtmlText(NextLine.ParentDescription)))
                    ElseIf String.IsNullOrWhiteSpace(NextLine.ParentDescription) Then
                        sbTmp.AppendLine(String.Format("</BR><B>Change(s) {0}</B>", HtmlText(NextLine.ParentCode)))
                    Else
                        sbTmp.AppendLine(String.Format("</BR><B>Change(s) {0} ({1})</B>", HtmlText(NextLine.ParentCode), HtmlText(NextLine.ParentDescription)))
                    End If
                End If
                ' A blank old or new value shows as an italic NULL, and any other value is
                ' underlined. For example, a blank old value and a new value of 5 render as
                ' "Changed from NULL to 5" with the 5 underlined.
                sbTmp.AppendLine(String.Format("<LI>{0} Changed from {1} to {2}</LI>", HtmlText(NextLine.Field), IIf(String.IsNullOrWhiteSpace(NextLine.OldValue), "<I>NULL</I>", String.Format("<U>{0}</U>", HtmlText(NextLine.OldValue))), IIf(String.IsNullOrWhiteSpace(NextLine.NewValue), "<I>NULL</I>", String.Format("<U>{0}</U>", HtmlText(NextLine.NewValue)))))
                sbTmp.AppendLine("</UL></P></BR>")
            End If
            ' Every mass-update row becomes its own block, keyed by its ChangeTime. A block for a
            ' time already stored is dropped.
            Try
                Log.Add(NextLine.ChangeTime, sbTmp.ToString)
            Catch ex As System.Exception
                'Ignore
            End Try
            ' Clearing here keeps each mass-update block separate, since the builder is reused for
            ' the next row.
            sbTmp.Clear()

        End Sub

        ''' <summary>
        ''' Adds the body lines for NextLine after PrevLine and decides when the current block ends.
        ''' With NextLine Nothing it only closes and stores the block. Otherwise it first closes
        ''' list levels, then may store the block and start a new one, and last writes the row's own
        ''' lines according to its TriggerType.
        ''' </summary>
        Private Sub AddLine(ByVal NextLine As ChangeLogInfo, ByVal PrevLine As ChangeLogInfo, ByVal sbTmp As StringBuilder, ByVal Log As Dictionary(Of Date, String))
            Dim sClose As String = ""
            If (NextLine Is Nothing) Then
                ' Writes one closing list tag per level plus one for the list StartBlock opened,
                ' so a top row at level 2 gives three.
                sClose = String.Join("", Enumerable.Repeat("</UL>", PrevLine.Level + 1))
                sClose = String.Format("{0}</P></BR>", sClose)
                sbTmp.AppendLine(sClose)
                Try
                    Log.Add(PrevLine.ChangeTime, sbTmp.ToString)
                Catch ex As System.Exception
                    'Ignore
                End Try
            Else
                ' When the level drops, lists are closed back to the new level plus one more; for
                ' example, previous level 3 and next level 1 gives three closing tags. At the same
                ' level with a different object type, only that type's list is closed.
                If NextLine.Level < PrevLine.Level Then
                    sbTmp.AppendLine(String.Join("", Enumerable.Repeat("</UL>", PrevLine.Level - NextLine.Level + 1)))
                ElseIf NextLine.Level.Equals(PrevLine.Level) AndAlso Not NextLine.ObjectType.Equals(PrevLine.ObjectType) Then
                    sbTmp.AppendLine("</UL>")
                End If
                ' If the Update type or Changetime is different then end previous line
                If (NextLine.Level = 0 AndAlso Not NextLine.ChangeTime.Equals(PrevLine.ChangeTime)) OrElse Not NextLine.UpdateType.Equals(PrevLine.UpdateType) OrElse (NextLine.UpdateType.Equals(PrevLine.UpdateType) AndAlso NextLine.UpdateType.Equals(ChangeTypeMassUpdate) AndAlso Not NextLine.ChangeTime.Equals(PrevLine.ChangeTime)) Then
                    ' Reached when a new block must start. Nested rows at a new ChangeTime do not
                    ' get here unless UpdateType changes, so they stay in their parent's block.
                    ' The extra closing list tag is written only when the object type is
                    ' unchanged.
                    If NextLine.ObjectType.Equals(PrevLine.ObjectType) Then
                        sbTmp.AppendLine("</ul></p></br>")
                    Else
                        sbTmp.AppendLine("</p></br>")
                    End If
                    ' The finished block is stored under the previous row's time. The builder is
                    ' then emptied and StartBlock writes the header for NextLine, so the rest of
                    ' this call writes into the new block.
                    Try
                        Log.Add(PrevLine.ChangeTime, sbTmp.ToString)
                    Catch ex As System.Exception
                        'Ignore
                    End Try
                    sbTmp.Clear()
                    StartBlock(NextLine, sbTmp, Log)
                End If
                ' Conversion rows and the two last-modified fields write nothing here, so those
                ' rows add no body lines. Import rows whose Field is one of the listed entity
                ' names are skipped as well.
                If Not NextLine.UpdateType.Equals(ChangeTypeConversion) AndAlso Not NextLine.Field.Equals(True, "Last Modified On", "Last Modified By") Then
                    If Not NextLine.UpdateType.Equals(ChangeTypeImport) OrElse Not NextLine.Field.Equals(True, "Supplier", "Product", "Account", "Customer", "Job", "Fixed Asset") Then
                        ' "I" and "D" rows write a type heading when the object type changes, and
                        ' an Added or Deleted line when the key or type changes. As a result,
                        ' several rows for one added or deleted record give a single line.
                        Select Case NextLine.TriggerType
                            Case "I"
                                If Not NextLine.ObjectType.Equals(PrevLine.ObjectType) Then
                                    sbTmp.AppendLine(String.Format("<B>{0}</B><UL>", NextLine.ObjectType.ToFriendlyName))
                                End If
                                If Not NextLine.PKValue.Equals(PrevLine.PKValue) OrElse Not NextLine.ObjectType.Equals(PrevLine.ObjectType) Then
                                    If String.IsNullOrWhiteSpace(NextLine.ParentCode) Then
                                        sbTmp.AppendLine(String.Format("</BR><B>Added {0}</B>", HtmlText(NextLine.ParentDescription)))
                                    ElseIf String.IsNullOrWhiteSpace(NextLine.ParentDescription) Then
                                        sbTmp.AppendLine(String.Format("</BR><B>Added {0}</B>", HtmlText(NextLine.ParentCode)))
                                    Else
                                        sbTmp.AppendLine(String.Format("</BR><B>Added {0} ({1})</B>", HtmlText(NextLine.ParentCode), HtmlText(NextLine.ParentDescription)))
                                    End If
                                End If
                            ' For "U", level 0 rows always list their field change directly, while
                            ' nested rows get a type heading and a Change(s) parent line on a new
                            ' type or key, then their fields. Import rows never reach either field
                            ' line: the second branch is entered only with type and key unchanged,
                            ' where its test reduces to the update type not being Import.
                            Case "U"
                                If Not NextLine.ObjectType.Equals(PrevLine.ObjectType) AndAlso Not NextLine.Level.Equals(0) Then
                                    sbTmp.AppendLine(String.Format("<B>{0}</B><UL>", NextLine.ObjectType.ToFriendlyName))
                                End If
                                If Not NextLine.ObjectType.Equals(PrevLine.ObjectType) OrElse Not NextLine.PKValue.Equals(PrevLine.PKValue) OrElse NextLine.Level.Equals(0) Then
                                    If Not NextLine.Level.Equals(0) Then
                                        If String.IsNullOrWhiteSpace(NextLine.ParentCode) Then
                                            sbTmp.AppendLine(String.Format("</BR><B>Change(s) {0}</B>", HtmlText(NextLine.ParentDescription)))
                                        ElseIf String.IsNullOrWhiteSpace(NextLine.ParentDescription) Then
                                            sbTmp.AppendLine(String.Format("</BR><B>Change(s) {0}</B>", HtmlText(NextLine.ParentCode)))
                                        Else
                                            sbTmp.AppendLine(String.Format("</BR><B>Change(s) {0} ({1})</B>", HtmlText(NextLine.ParentCode), HtmlText(NextLine.ParentDescription)))
                                        End If
                                    End If
                                    If Not NextLine.UpdateType.Equals(ChangeTypeImport) Then
                                        sbTmp.AppendLine(String.Format("<LI>{0} Changed from {1} to {2}</LI>", HtmlText(NextLine.Field), IIf(String.IsNullOrWhiteSpace(NextLine.OldValue), "<I>NULL</I>", String.Format("<U>{0}</U>", HtmlText(NextLine.OldValue))), IIf(String.IsNullOrWhiteSpace(NextLine.NewValue), "<I>NULL</I>", String.Format("<U>{0}</U>", HtmlText(NextLine.NewValue)))))
                                    End If
                                ElseIf Not NextLine.ObjectType.Equals(PrevLine.ObjectType) OrElse Not NextLine.PKValue.Equals(PrevLine.PKValue) OrElse Not NextLine.UpdateType.Equals(ChangeTypeImport) Then
                                    sbTmp.AppendLine(String.Format("<LI>{0} Changed from {1} to {2}</LI>", HtmlText(NextLine.Field), IIf(String.IsNullOrWhiteSpace(NextLine.OldValue), "<I>NULL</I>", String.Format("<U>{0}</U>", HtmlText(NextLine.OldValue))), IIf(String.IsNullOrWhiteSpace(NextLine.NewValue), "<I>NULL</I>", String.Format("<U>{0}</U>", HtmlText(NextLine.NewValue)))))
                                End If
                            Case "D"
                                If Not NextLine.ObjectType.Equals(PrevLine.ObjectType) Then
                                    sbTmp.AppendLine(String.Format("<B>{0}</B><UL>", NextLine.ObjectType.ToFriendlyName))
                                End If
                                If Not NextLine.PKValue.Equals(PrevLine.PKValue) OrElse Not NextLine.ObjectType.Equals(PrevLine.ObjectType) Then
                                    If String.IsNullOrWhiteSpace(NextLine.ParentCode) Then
                                        sbTmp.AppendLine(String.Format("</BR><B>Deleted {0}</B>", HtmlText(NextLine.ParentDescription)))
                                    ElseIf String.IsNullOrWhiteSpace(NextLine.ParentDescription) Then
                                        sbTmp.AppendLine(String.Format("</BR><B>Deleted {0}</B>", HtmlText(NextLine.ParentCode)))
                                    Else
                                        sbTmp.AppendLine(String.Format("</BR><B>Deleted {0} ({1})</B>", HtmlText(NextLine.ParentCode), HtmlText(NextLine.ParentDescription)))
                                    End If
                                End If
                        End Select
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Writes the heading for a new block with date, time, user and machine; the wording comes
        ''' from TriggerType and the colour from UpdateType. Conversion headings close their
        ''' paragraph at once, since AddLine writes no body for them. Other headings open the list
        ''' that the closing tags in AddLine later end. A TriggerType other than I, U or D gives
        ''' only the suffix tag.
        ''' </summary>
        Private Sub StartBlock(ByVal tmpChangeLog As ChangeLogInfo, ByVal sbTmp As StringBuilder, ByVal Log As Dictionary(Of Date, String))
            Dim sOpen As String = ""
            Dim FontColor As String = "Black"
            Select Case tmpChangeLog.UpdateType
                Case ChangeTypeExternal
                    FontColor = "Red"
                Case ChangeTypeMassUpdate
                    FontColor = "Green"
                Case ChangeTypeImport
                    FontColor = "Blue"
            End Select
            Select Case tmpChangeLog.TriggerType
                Case "I"
                    sOpen = String.Format("<P><FONT COLOR='{4}'><B>On {0} at {1} this was created by {2} on {3}</B></FONT>", tmpChangeLog.ChangeTime.ToLongDateString, tmpChangeLog.ChangeTime.ToLongTimeString, HtmlText(tmpChangeLog.ChangedBy), HtmlText(tmpChangeLog.MachineName), FontColor)

                Case "U"
                    sOpen = String.Format("<P><FONT COLOR='{4}'><B>On {0} at {1} changes were made by {2} on {3}</B></FONT>", tmpChangeLog.ChangeTime.ToLongDateString, tmpChangeLog.ChangeTime.ToLongTimeString, HtmlText(tmpChangeLog.ChangedBy), HtmlText(tmpChangeLog.MachineName), FontColor)
                Case "D"
                    ' The delete heading names the record itself, so its format uses seven
                    ' placeholders and the colour moves to argument 6.
                    sOpen = String.Format("<P><FONT COLOR='{6}'><B>On {0} at {1} {2} ({3}) was deleted by {4} on {5}</B></FONT>", tmpChangeLog.ChangeTime.ToLongDateString, tmpChangeLog.ChangeTime.ToLongTimeString, HtmlText(tmpChangeLog.ParentCode), HtmlText(tmpChangeLog.ParentDescription), HtmlText(tmpChangeLog.ChangedBy), HtmlText(tmpChangeLog.MachineName), FontColor)
            End Select
            If tmpChangeLog.UpdateType.Equals(ChangeTypeConversion) Then
                sOpen += "</P>"
            Else
                sOpen += "<UL>"
            End If
            sbTmp.AppendLine(sOpen)
        End Sub

        ''' <summary>
        ''' Plays the same role as AddLine for E rows, with simpler rules. A block ends only when
        ''' ChangeTime changes, and every closing string also ends the red font opened by
        ''' ExternalStartBlock. Added and Deleted entries are list items rather than bold lines.
        ''' Level changes close no lists here; only the final call closes Level plus one lists.
        ''' </summary>
        Private Sub ExternalAddLine(ByVal NextLine As ChangeLogInfo, ByVal PrevLine As ChangeLogInfo, ByVal sbTmp As StringBuilder, ByVal Log As Dictionary(Of Date, String))
            Dim sClose As String = ""
            If (NextLine Is Nothing) Then
                sClose = String.Join("", Enumerable.Repeat("</UL>", PrevLine.Level + 1))
                sClose = String.Format("{0}</FONT></P></BR>", sClose)
                sbTmp.AppendLine(sClose)
                Try
                    Log.Add(PrevLine.ChangeTime, sbTmp.ToString)
                Catch ex As System.Exception
                    'Ignore
                End Try
            Else
                ' A new time ends the block: closing tags are written, the block is stored under
                ' the previous time, the builder is cleared and the next header is written. For
                ' example, rows at one time for two keys stay in one block, while a later time
                ' starts another.
                If Not NextLine.ChangeTime.Equals(PrevLine.ChangeTime) Then
                    If NextLine.ObjectType.Equals(PrevLine.ObjectType) Then
                        sbTmp.AppendLine("</ul></FONT></p></br>")
                    Else
                        sbTmp.AppendLine("</FONT></p></br>")
                    End If
                    Try
                        Log.Add(PrevLine.ChangeTime, sbTmp.ToString)
                    Catch ex As System.Exception
                        'Ignore
                    End Try
                    sbTmp.Clear()
                    ExternalStartBlock(NextLine, sbTmp, Log)
                End If
                Select Case NextLine.TriggerType
                    Case "I"
                        If Not NextLine.ObjectType.Equals(PrevLine.ObjectType) Then
                            sbTmp.AppendLine(String.Format("<B>{0}</B><UL>", NextLine.ObjectType.ToFriendlyName))
                        End If
                        If Not NextLine.PKValue.Equals(PrevLine.PKValue) OrElse Not NextLine.ObjectType.Equals(PrevLine.ObjectType) Then
                            If String.IsNullOrWhiteSpace(NextLine.ParentCode) Then
                                sbTmp.AppendLine(String.Format("<LI>Added {0}</LI>", HtmlText(NextLine.ParentDescription)))
                            ElseIf String.IsNullOrWhiteSpace(NextLine.ParentDescription) Then
                                sbTmp.AppendLine(String.Format("<LI>Added {0}</LI>", HtmlText(NextLine.ParentCode)))
                            Else
                                sbTmp.AppendLine(String.Format("<LI>Added {0} ({1})</LI>", HtmlText(NextLine.ParentCode), HtmlText(NextLine.ParentDescription)))
                            End If
                        End If
                    Case "U"
                        If Not NextLine.ObjectType.Equals(PrevLine.ObjectType) AndAlso Not NextLine.Level.Equals(0) Then
                            sbTmp.AppendLine(String.Format("<B>{0}</B><UL>", NextLine.ObjectType.ToFriendlyName))
                        End If
                        ' The extra Equals test is meant for the first row of the pass, which is
                        ' passed as both arguments, so that it writes its parent and field line
                        ' even at a nested level. Later rows with the same type and key fall to
                        ' the second branch and list only the field.
                        If Not NextLine.ObjectType.Equals(PrevLine.ObjectType) OrElse Not NextLine.PKValue.Equals(PrevLine.PKValue) OrElse NextLine.Level.Equals(0) OrElse NextLine.Equals(PrevLine) Then
                            If Not NextLine.Level.Equals(0) Then
                                If String.IsNullOrWhiteSpace(NextLine.ParentCode) Then
                                    sbTmp.AppendLine(String.Format("</BR><B>Change(s) {0}</B>", HtmlText(NextLine.ParentDescription)))
                                ElseIf String.IsNullOrWhiteSpace(NextLine.ParentDescription) Then
                                    sbTmp.AppendLine(String.Format("</BR><B>Change(s) {0}</B>", HtmlText(NextLine.ParentCode)))
                                Else
                                    sbTmp.AppendLine(String.Format("</BR><B>Change(s) {0} ({1})</B>", HtmlText(NextLine.ParentCode), HtmlText(NextLine.ParentDescription)))
                                End If
                            End If
                            sbTmp.AppendLine(String.Format("<LI>{0} Changed from {1} to {2}</LI>", HtmlText(NextLine.Field), IIf(String.IsNullOrWhiteSpace(NextLine.OldValue), "<I>NULL</I>", String.Format("<U>{0}</U>", HtmlText(NextLine.OldValue))), IIf(String.IsNullOrWhiteSpace(NextLine.NewValue), "<I>NULL</I>", String.Format("<U>{0}</U>", HtmlText(NextLine.NewValue)))))
                        ElseIf NextLine.ObjectType.Equals(PrevLine.ObjectType) AndAlso NextLine.PKValue.Equals(PrevLine.PKValue) Then
                            sbTmp.AppendLine(String.Format("<LI>{0} Changed from {1} to {2}</LI>", HtmlText(NextLine.Field), IIf(String.IsNullOrWhiteSpace(NextLine.OldValue), "<I>NULL</I>", String.Format("<U>{0}</U>", HtmlText(NextLine.OldValue))), IIf(String.IsNullOrWhiteSpace(NextLine.NewValue), "<I>NULL</I>", String.Format("<U>{0}</U>", HtmlText(NextLine.NewValue)))))
                        End If
                    Case "D"
                        If Not NextLine.ObjectType.Equals(PrevLine.ObjectType) Then
                            sbTmp.AppendLine(String.Format("<B>{0}</B><UL>", NextLine.ObjectType.ToFriendlyName))
                        End If
                        If Not NextLine.PKValue.Equals(PrevLine.PKValue) OrElse Not NextLine.ObjectType.Equals(PrevLine.ObjectType) Then
                            If String.IsNullOrWhiteSpace(NextLine.ParentCode) Then
                                sbTmp.AppendLine(String.Format("<LI>Deleted {0}</LI>", HtmlText(NextLine.ParentDescription)))
                            ElseIf String.IsNullOrWhiteSpace(NextLine.ParentDescription) Then
                                sbTmp.AppendLine(String.Format("<LI>Deleted {0}</LI>", HtmlText(NextLine.ParentCode)))
                            Else
                                sbTmp.AppendLine(String.Format("<LI>Deleted {0} ({1})</LI>", HtmlText(NextLine.ParentCode), HtmlText(NextLine.ParentDescription)))
                            End If
                        End If

                End Select
            End If
        End Sub

        ''' <summary>
        ''' Opens a red paragraph and a list for an E block. The font tag is left open here and
        ''' closed by ExternalAddLine. Unlike StartBlock, added records are also named in the
        ''' heading. A TriggerType other than I, U or D produces only an empty line.
        ''' </summary>
        Private Sub ExternalStartBlock(ByVal tmpChangeLog As ChangeLogInfo, ByVal sbTmp As StringBuilder, ByVal Log As Dictionary(Of Date, String))
            Dim sOpen As String = ""
            Select Case tmpChangeLog.TriggerType
                Case "I"
                    sOpen = String.Format("<P><font color='red'><B>On {0} at {1} {2} ({3}) was added by {4} on {5}</B><UL>", tmpChangeLog.ChangeTime.ToLongDateString, tmpChangeLog.ChangeTime.ToLongTimeString, HtmlText(tmpChangeLog.ParentCode), HtmlText(tmpChangeLog.ParentDescription), HtmlText(tmpChangeLog.ChangedBy), HtmlText(tmpChangeLog.MachineName))
                Case "U"
                    sOpen = String.Format("<P><font color='red'><B>On {0} at {1} changes were made by {2} on {3}</B><UL>", tmpChangeLog.ChangeTime.ToLongDateString, tmpChangeLog.ChangeTime.ToLongTimeString, HtmlText(tmpChangeLog.ChangedBy), HtmlText(tmpChangeLog.MachineName))
                Case "D"
                    sOpen = String.Format("<P><font color='red'><B>On {0} at {1} {2} ({3}) was deleted by {4} on {5}</B><UL>", tmpChangeLog.ChangeTime.ToLongDateString, tmpChangeLog.ChangeTime.ToLongTimeString, HtmlText(tmpChangeLog.ParentCode), HtmlText(tmpChangeLog.ParentDescription), HtmlText(tmpChangeLog.ChangedBy), HtmlText(tmpChangeLog.MachineName))
            End Select
            sbTmp.AppendLine(sOpen)
        End Sub

        ''' <summary>
        ''' Called by the data portal with the criteria built in GetList. Rows come from one stored
        ''' procedure in up to two result sets: the first gives the change rows, and the optional
        ''' second gives log-clearing records used only for ClearChangeLogHistory.
        ''' </summary>
        Protected Overloads Sub DataPortal_Fetch(criteria As SingleCriteria(Of T, Integer))
            ' set read only to false to ensure that the list 
            ' items can be populated
            Dim lastClearDate As Date
            IsReadOnly = False

            ' prevent Notify calls on each child item
            RaiseListChangedEvents = False

            ' The connection manager, command and reader are disposed by the Using blocks even
            ' when the procedure fails, and any exception still reaches the caller.
            Using ctx As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandTimeout = Core.Data.Database.DefaultExtendedCommandTimeOut
                    ' Each ChangeLogTypes member maps to one procedure, and the results of each
                    ' are read by the same code below.
                    Select Case LogType
                        Case ChangeLogTypes.Account
                            cmd.CommandText = "[gl].[getAccountChangeLog]"
                        Case ChangeLogTypes.Customer
                            cmd.CommandText = "[dr].[getCustomerChangeLog]"
                        Case ChangeLogTypes.Product
                            cmd.CommandText = "[ic].[getProductChangeLog]"
                        Case ChangeLogTypes.Supplier
                            cmd.CommandText = "[cr].[getSupplierChangeLog]"
                        Case ChangeLogTypes.Job
                            cmd.CommandText = "[jc].[getJobChangeLog]"
                        Case ChangeLogTypes.StructuredProduct
                            cmd.CommandText = "[ic].[getStructuredProductChangeLog]"
                        Case ChangeLogTypes.Project
                            cmd.CommandText = "[gl].[getProjectChangeLog]"
                        Case ChangeLogTypes.FixedAsset
                            cmd.CommandText = "[fa].[getFixedAssetChangeLog]"
                        Case ChangeLogTypes.ServiceItem
                            cmd.CommandText = "[sv].[getServiceItemChangeLog]"
                        Case ChangeLogTypes.ServiceRequest
                            cmd.CommandText = "[sv].[getServiceRequestChangeLog]"
                        Case ChangeLogTypes.Campaign
                            cmd.CommandText = "[crm].[getCampaignChangeLog]"
                        Case ChangeLogTypes.ServiceModel
                            cmd.CommandText = "[sv].[getServiceModelChangeLog]"
                    End Select
                    ' The record key given to GetList as Id is sent to the procedure as @PKValue.
                    cmd.Parameters.AddWithValue("@PKValue", Convert.ToInt32(criteria.Value))
                    Using dr As New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                        While dr.Read
                            ' Each row of the first result set becomes one ChangeLogInfo through
                            ' GetObject, kept in the order the procedure returns; GetLog sorts the
                            ' rows again itself.
                            Me.Add(ChangeLogInfo.GetObject(dr))
                        End While
                        'Get the Clear history
                        If dr.NextResult() Then
                            ' Stays empty if no row passes the checks below.
                            Dim clearHistory As String = ""
                            While dr.Read
                                Dim objectDescription As String = dr.GetString("ObjectDescription")
                                ' Only a ten-character ObjectDescription is read as a date:
                                ' characters one to four give the year, six and seven the month,
                                ' and nine and ten the day, with the characters between them
                                ' skipped. Other lengths are ignored. A ten-character value with
                                ' non-digits in those places makes Integer.Parse throw, which ends
                                ' the fetch with that exception.
                                If objectDescription.Length = 10 Then
                                    Dim vDate As Date = New Date(Integer.Parse(objectDescription.Substring(0, 4)), Integer.Parse(objectDescription.Substring(5, 2)), Integer.Parse(objectDescription.Substring(8, 2)))
                                    ' lastClearDate starts at Date.MinValue, so the first date
                                    ' passes the first test. Later rows replace the message only
                                    ' with a later date, which leaves the most recent clear. The
                                    ' date must also fall on or after the ChangeTime of the last
                                    ' change row loaded, if any.
                                    If vDate > lastClearDate AndAlso (Me.Count = 0 OrElse vDate >= Me(Me.Count - 1).ChangeTime) Then
                                        'Have a valid date
                                        clearHistory = String.Format("<B><FONT COLOR='Purple'>On {0:F} the change log was cleared by {1} on {2} for data before {3:dd MMM yyyy}</FONT></B></BR></BR>", dr.GetDateTime("ActionTime"), HtmlText(dr.GetString("UserName")), HtmlText(dr.GetString("MachineName")), vDate)
                                        'Set the Last Valid Date
                                        lastClearDate = vDate
                                    End If
                                End If
                            End While
                            ' Assigned only after every row is read, so the notice describes the
                            ' latest qualifying clear.
                            _ClearChangeLogHistory = clearHistory
                        End If
                    End Using
                End Using
            End Using
            ' tell the list that we are done adding items
            ' and the list is ready to seralized
            IsReadOnly = True

            ' allow Notify calls again
            RaiseListChangedEvents = True
        End Sub
    End Class
End Namespace
