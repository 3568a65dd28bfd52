' Holds the budget lines of one job, one line per reader row, and applies imported rows to the
' matching line. An imported row is matched by stage code and cost centre code. Each code is
' compared only when the job has stages or cost centres.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla

Namespace JobCosting

    <Serializable()>
    Public NotInheritable Class JobBudgetLineList
        Inherits CalvefenBusinessListBase(Of JobBudgetLineList, JobBudgetLine)

#Region "DataPortal"

        Private Sub New()
        End Sub
        Friend Shared Function GetList(edr As ExtendedSafeDataReader) As JobBudgetLineList
            Return DataPortal.FetchChild(Of JobBudgetLineList)(edr)
        End Function

        ''' <summary>
        ''' Problems with cost, revenue and the line lookup are collected into one comma-separated
        ''' message and thrown together. No line is changed unless a line matches and both values
        ''' parse.
        ''' </summary>
        Public Sub ImportTransactionLine(edr As ExtendedSafeDataReader, ByVal job As JobDetailInfo)

            ' Stage stays Nothing when the job has no stages, and the match below then ignores it.
            ' CostCentre is handled the same way.
            Dim Stage As String = Nothing
            If job.Stages.Any Then
                Stage = edr.ParseString("Stage")
            End If
            Dim CostCentre As String = Nothing
            If job.CostCentres.Any Then
                CostCentre = edr.ParseString("CostCentre")
            End If
            Dim cCost As String = edr.ParseString("Cost")
            Dim cRev As String = edr.ParseString("Revenue")
            Dim decCost, decRev As Decimal
            Dim strErrors As String = ""

            ' Decimal.TryParse here uses the current culture. Both a blank value and an unparsable
            ' one are reported.
            If String.IsNullOrWhiteSpace(cCost) OrElse Not Decimal.TryParse(cCost, decCost) Then
                strErrors = String.Format("{0}", If(String.IsNullOrWhiteSpace(cCost), "No value was provided for Cost", String.Format("Value {0} is not a valid value for Cost", cCost)))
            End If

            If String.IsNullOrWhiteSpace(cRev) OrElse Not Decimal.TryParse(cRev, decRev) Then
                strErrors = AddToString(strErrors, String.Format("{0}", If(String.IsNullOrWhiteSpace(cRev), "No value was provided for Revenue", String.Format("Value {0} Is Not a valid value For Revenue", cRev))))
            End If

            ' Takes the first matching line. If the job has neither stages nor cost centres, the
            ' first line in the list matches.
            Dim bl = Me.Items.FirstOrDefault(Function(o) (Not job.Stages.Any OrElse o.StageCode = Stage) AndAlso (Not job.CostCentres.Any OrElse o.CostCentreCode = CostCentre))
            If bl IsNot Nothing And String.IsNullOrWhiteSpace(strErrors) Then
                ' Order matters when rules run in the Normal state. Setting cost first recomputes
                ' revenue from the old markup, and setting revenue afterwards replaces it and
                ' recomputes markup, so the imported revenue is kept.
                bl.Cost = decCost
                bl.Revenue = decRev
            Else
                If bl Is Nothing Then strErrors = AddToString(strErrors, String.Format("Budget Line for{0}{1} was not found",
                                                                               If(Not String.IsNullOrWhiteSpace(Stage), String.Format(" Stage {0}", Stage), String.Empty),
                                                                               If(Not String.IsNullOrWhiteSpace(CostCentre), String.Format(" and Cost Centre {0}", CostCentre), String.Empty)))
                Throw New System.Exception(strErrors)
            End If

        End Sub

        ''' <summary>
        ''' Joins messages with a comma, so two errors read "No value was provided for Cost, No
        ''' value was provided for Revenue".
        ''' </summary>
        Private Function AddToString(BaseMsg As String, AddMsg As String) As String
            If String.IsNullOrWhiteSpace(BaseMsg) Then
                Return AddMsg
            Else
                Return String.Format("{0}, {1}", BaseMsg, AddMsg)
            End If
        End Function

        ''' <summary>
        ''' Each row goes through GetObject, which decides per row whether to create the line or
        ''' fetch it.
        ''' </summary>
        Private Sub Child_Fetch(edr As ExtendedSafeDataReader)
            While edr.Read
                Me.Add(JobBudgetLine.GetObject(edr))
            End While

        End Sub

#End Region

    End Class

End Namespace
