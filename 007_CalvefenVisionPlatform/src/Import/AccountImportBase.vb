' Turns previewed account rows into SQL batches and holds shared helpers that split an account
' code into its general-ledger segments. GetScripts walks the preview data and emits one
' transaction per savable account. New accounts go through the import procedure; existing ones are
' updated in place between reconciliation-log and change-log calls. A single cache refresh is
' appended last. BuildSegmentInsertString and AccountCodeIsValid both depend on GetSegmentList and
' GetSegmentSeparator and walk the code with the same position arithmetic.
Imports Calvefen.Vision.Platform.Extensions.StringExtensions
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Calvefen.Vision.Platform.Common
Imports CoreData = Calvefen.Vision.Platform.Core.Data


Namespace Import

    <Serializable()>
    Public Class AccountImportBase
        Inherits CalvefenImportBase(Of AccountImportList, AccountImport)


        Public Overrides ReadOnly Property UpdateObjectType As String
            Get
                Return "Account"
            End Get
        End Property

        Public Overrides ReadOnly Property AllowCreateNew As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Shared cache for GetFullAccountCodeMask, common to every instance; only a non-empty
        ''' value is reused.
        ''' </summary>
        Private Shared Property SegmentMask As String

        ''' <summary>
        ''' Returns one script per savable preview account followed by the cache refresh, so the
        ''' list always holds that final entry even when nothing is savable.
        ''' </summary>
        Public Overrides Function GetScripts() As List(Of String)
            Dim scripts As New List(Of String)()
            ' The procedure writes the account key into @Id through OUTPUT, and |COLUMNS| is
            ' replaced per account with its mapped parameter list.
            Dim accountTemplate As String = String.Format("EXEC {0} @AccountId = @Id OUTPUT, |COLUMNS| ", Naming.SPNames.ImportAccount)
            Dim logValidateTemplate As String = String.Format("EXEC {0} '{1}', '{2}', '{3}', @Id", Naming.SPNames.ValidateReconciliationLog, Naming.ProcessType.VisionImport, Naming.Tables.Account.FullName, Naming.FieldNames.AccountId)
            Dim changeLogTemplate As String = String.Format("EXEC {0} {1},{2},{3},{4},{5}", Naming.SPNames.ChangeLogMassUpdate, Naming.DBSchema.GL, Naming.TableNames.Account, "@Id", "@Id", "U")
            Dim logMergeTemplate As String = String.Format("EXEC {0} '{1}', '{2}', '{3}', @Id", Naming.SPNames.MergeReconciliationLog, Naming.ProcessType.VisionImport, Naming.Tables.Account.FullName, Naming.FieldNames.AccountId)
            Dim updateBaseTemplate As String = String.Format("UPDATE {0} SET |COLUMNS| WHERE {1} = ", Naming.Tables.Account.FullName, Naming.FieldNames.AccountId)
            Dim updateCacheTemplate As String = String.Format("EXEC {0} '{1}'", Naming.SPNames.UpdateCache, "Account")

            Dim s As New Text.StringBuilder()
            For Each acc As AccountImport In _previewData
                If acc.IsSavable Then
                    s.AppendLine("BEGIN")
                    s.AppendLine("BEGIN TRAN")

                    Dim sprocScript As String = Nothing

                    ' @Id is declared inside every block because each account becomes a separate
                    ' script; the log, change-log and extended-property statements all read it.
                    s.AppendLine("DECLARE @Id AS INTEGER")
                    If acc.IsNew Then
                        sprocScript = accountTemplate.Replace("|COLUMNS|", BuildInsertString(Mappings, acc, "@CreatedBy", "@ApplicationKey"))
                        sprocScript += BuildSegmentInsertString(acc)
                        s.AppendLine(sprocScript)
                        s.AppendLine(BuildExtendedPropertyUpdate(Mappings, acc))
                    Else
                        ' Existing accounts skip the procedure and load their known key into @Id
                        ' so the shared templates can address the row.
                        s.AppendLine(String.Format("SELECT @Id = {0}", acc.Id))
                        ' The reconciliation log is validated before the update and merged after
                        ' it, both keyed on this account's @Id.
                        s.AppendLine(logValidateTemplate)
                        s.AppendLine(BuildUpdateString(Mappings, acc, Naming.Tables.Account.FullName, Naming.FieldNames.AccountId, "@Id", "LastModifiedBy", "LastModifiedOn"))
                        s.AppendLine(logMergeTemplate)
                        s.AppendLine(BuildBankUpdateStatements(Naming.Tables.BankAccount.FullName, "AccountId", acc))
                        s.AppendLine(BuildExtendedPropertyUpdate(Mappings, acc))
                        s.AppendLine(changeLogTemplate)
                    End If

                    s.AppendLine("COMMIT TRAN")
                    s.AppendLine("END")
                    ' Each script carries its own BEGIN TRAN and COMMIT, so one account's batch
                    ' stands apart from the others.
                    scripts.Add(s.ToString())
                End If
                ' Cleared on every pass, savable or not, so a script never carries text from an
                ' earlier account.
                s.Clear()

                If UIUpdateMethod IsNot Nothing Then
                    UIUpdateMethod.Invoke()
                End If

            Next

            scripts.Add(updateCacheTemplate)
            Return scripts

        End Function

        ''' <summary>
        ''' Re-runs update-time rules on savable rows only, firing the progress callback before each
        ''' check; the list is materialised first so the loop works on a fixed snapshot.
        ''' </summary>
        Public Overrides Sub DoCheckRulesWithLocking()
            For Each acc As AccountImport In GetPreviewData().Where(Function(obj) obj.IsSavable).ToList()

                If UIUpdateMethod IsNot Nothing Then
                    UIUpdateMethod.Invoke()
                End If

                acc.CheckRules(Validation.ValidationRuleState.OnUpdate)
            Next
        End Sub

        ''' <summary>
        ''' Fills the five segment arguments by slicing acc.Code by each mask: with masks "AAA" and
        ''' "BB" and separator "-", code "100-20" yields "100" at position 0, then "20" at position
        ''' 4. An optional segment equal to its mask, or a code not found for its level, ends as
        ''' null.
        ''' </summary>
        Private Function BuildSegmentInsertString(acc As AccountImport) As String
            Dim template As String = ", @Segment1 = @Segment1In, @Segment2 = @Segment2In, @Segment3 = @Segment3In, @Segment4 = @Segment4In, @Segment5 = @Segment5In"
            Dim tmpValue As String = acc.Code

            Dim pos As Integer = 0
            Dim tp As String = ""
            Dim SegmentId As Integer
            Dim sep As String = GetSegmentSeparator()
            Dim segment As GLSegment
            Dim segmentList As List(Of GLSegment) = GetSegmentList()
            For i As Integer = 0 To segmentList.Count - 1
                segment = segmentList.Item(i)
                If segment.SegmentMask <> String.Empty Then
                    tp = tmpValue.Substring(pos, segment.SegmentMask.Length)

                    If segmentList.Item(i).IsRequired OrElse tp <> segment.PaddedSegmentMask Then
                        SegmentId = CoreData.ScalarCommand.Execute(Of Int32)(String.Format("SELECT {0} FROM {2} WHERE {1} = '{3}' AND SEGMENTLEVELID = {4}", Naming.ColumnNames.SegmentId, Naming.ColumnNames.SegmentCode, Naming.Tables.Segment.FullName, tp.Replace("'", "''"), segment.SegmentId))
                        If SegmentId > 0 Then
                            template = template.Replace(String.Format("@Segment{0}In", i + 1), SegmentId.ToString())
                        End If
                    End If
                    ' No-op if the id was already substituted; otherwise the placeholder becomes
                    ' null.
                    template = template.Replace(String.Format("@Segment{0}In", i + 1), "null")

                    pos += segment.SegmentMask.Length + sep.Length
                End If
            Next

            Dim sl As GLSegment
            ' Segments with no mask among the first five get null, covering placeholders the first
            ' loop skipped.
            For i As Integer = 0 To 4
                sl = segmentList.Item(i)
                If sl.SegmentMask = String.Empty Then
                    template = template.Replace(String.Format("@Segment{0}In", i + 1), "null")
                End If
            Next

            Return template
        End Function

        Public Shared Function GetSegmentSeparator() As String
            ' A missing separator setting comes back as an empty string, so callers can use its
            ' Length without a null check.
            Return If(CoreData.ScalarCommand.Execute(Of String)(String.Format("SELECT {0} FROM {1}", Naming.ColumnNames.SegmentSeparator, Naming.Tables.AccountSettings.FullName)), "")
        End Function

        Public Shared Function GetFullAccountCodeMask() As String
            ' An empty or null mask is never cached, so such a result is queried again on each
            ' call.
            If Not String.IsNullOrEmpty(SegmentMask) Then
                Return SegmentMask
            End If
            SegmentMask = CoreData.ScalarCommand.Execute(Of String)(String.Format("SELECT {0}()", Naming.FunctionNames.AccountMask))
            Return SegmentMask
        End Function

        ''' <summary>
        ''' PaddedSegmentMask is set to the same edit mask, which is what lets callers recognise an
        ''' untouched optional segment.
        ''' </summary>
        Public Shared Function GetSegmentList() As List(Of GLSegment)
            Dim s As New List(Of GLSegment)
            Dim options As List(Of SegmentOptionInfo) = SegmentOptionInfoList.GetList().OrderBy(Function(o) o.SortOrder).ToList()
            options.ForEach(Sub(o) s.Add(New GLSegment With {.SegmentId = o.Id, .SegmentMask = o.EditMask, .IsRequired = o.Required, .PaddedSegmentMask = o.EditMask, .SortOrder = o.SortOrder}))
            Return s
        End Function

        ''' <summary>
        ''' Requires the full mask's length and that each segment code exists for the level whose
        ''' sort order is its 1-based position. For masks "AAA","BB" with "-" on "100-20": lengths
        ''' match, "100" is looked up, position 4 needs "-" at index 3; after "20" position 7 passes
        ''' the end, so no separator check.
        ''' </summary>
        Public Shared Function AccountCodeIsValid(fullAccountCodeMask As String, tmpValue As String, segmentList As List(Of GLSegment), segmentSep As String) As Boolean
            Dim pos As Integer = 0
            Dim tp As String = ""

            If tmpValue.Length <> fullAccountCodeMask.Length Then
                Return False
            End If

            For i As Integer = 0 To segmentList.Count - 1
                If segmentList.Item(i).SegmentMask <> String.Empty Then
                    tp = tmpValue.Substring(pos, segmentList.Item(i).SegmentMask.Length)

                    If Not segmentList.Item(i).IsRequired Then
                        ' An optional segment left as its mask is accepted without a lookup or
                        ' separator check.
                        If tp = segmentList.Item(i).PaddedSegmentMask Then
                            pos += segmentList.Item(i).SegmentMask.Length + segmentSep.Length
                            Continue For
                        End If
                    End If

                    If Not CoreData.ScalarCommand.RecordExists(
            String.Format("SELECT NULL 
                                                  FROM {0} S
                                                 INNER JOIN {1} SL
                                                    ON S.{2} = SL.{3}
                                                 WHERE S.{4} = '{5}'
                                                   AND SL.{6} = {7}",
                          Naming.Tables.Segment.FullName,
                          Naming.Tables.SegmentLevel.FullName,
                          Naming.FieldNames.SegmentLevelId,
                          Naming.FieldNames.SegmentLevelId,
                          Naming.FieldNames.SegmentCode,
                          tp.Replace("'", "''"),
                          Naming.ColumnNames.SortOrder,
                          i + 1)) Then

                        Return False
                    End If

                    pos += segmentList.Item(i).SegmentMask.Length + segmentSep.Length
                    If segmentSep.Length > 0 Then
                        If pos < tmpValue.Length Then
                            If tmpValue.Substring(pos - 1, 1) <> segmentSep Then
                                Return False
                            End If
                        End If
                    End If
                End If
            Next
            Return True
        End Function

        ''' <summary>
        ''' Value type describing one segment: its id, edit mask, whether it must be filled, its
        ''' blank pattern and sort order.
        ''' </summary>
        Public Structure GLSegment
            Public Property SegmentId() As Integer
            Public Property SegmentMask() As String
            Public Property IsRequired() As Boolean
            Public Property PaddedSegmentMask() As String
            Public Property SortOrder() As Integer
        End Structure

    End Class

End Namespace
