' Builds a creditor's aged-balance summary as a read-only list of period lines.
' AgedBalanceInfoList reads one AgedBalanceInfo per data-reader row, then appends computed lines:
' a total balance (Id 5) and, when a credit row (Id 6) is non-zero, a remaining credit (Id 7).
' Every line is created through the data portal, since the private constructors leave GetObject
' and the New...Line factories as the only way in.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions
Namespace Creditors.Enquiry

    <Serializable()> Public Class AgedBalanceInfo
        Inherits CalvefenReadOnlyBase(Of AgedBalanceInfo)

#Region " Business Properites and Methods "

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property


        Private Shared ReadOnly _AmountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Amount)
        Public ReadOnly Property Amount() As Decimal
            Get
                Return GetProperty(_AmountProperty)
            End Get
        End Property

#End Region

#Region " Constructors "

        Private Sub New()
        End Sub

#End Region

#Region " Data Access & Retreival "
        ''' <summary>
        ''' Routes to the reader overload of Child_Fetch; the caller must already have moved the
        ''' reader onto a row.
        ''' </summary>
        Friend Overloads Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As AgedBalanceInfo
            Return DataPortal.FetchChild(Of AgedBalanceInfo)(dr)
        End Function

        ''' <summary>
        ''' The three-argument fetch lands on the second Child_Fetch overload, fixing Id 5 as the
        ''' total slot the list later looks up.
        ''' </summary>
        Friend Overloads Shared Function NewTotalBalanceLine(ByVal value As Decimal) As AgedBalanceInfo
            Return DataPortal.FetchChild(Of AgedBalanceInfo)(5, "Total Balance", value)
        End Function

        Friend Overloads Shared Function NewRemainingCreditLine(ByVal value As Decimal) As AgedBalanceInfo
            Return DataPortal.FetchChild(Of AgedBalanceInfo)(7, "Remaining Credit", value)
        End Function

        ''' <summary>
        ''' Maps AgePeriod, AgeDescription and OutstandingTotal from the current row.
        ''' </summary>
        Private Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)

            With dr
                LoadProperty(_IdProperty, .GetInteger("AgePeriod"))
                LoadProperty(_DescriptionProperty, .GetString("AgeDescription"))
                LoadProperty(_AmountProperty, .GetDecimal("OutstandingTotal"))
            End With
        End Sub

        Private Sub Child_Fetch(ByVal Id As Integer, ByVal Description As String, ByVal value As Decimal)

            LoadProperty(_IdProperty, Id)
            LoadProperty(_DescriptionProperty, Description)
            LoadProperty(_AmountProperty, value)

        End Sub

#End Region

    End Class

    <Serializable()> Public Class AgedBalanceInfoList
        Inherits CalvefenReadOnlyListBase(Of AgedBalanceInfoList, AgedBalanceInfo)

#Region " Business Properites and Methods "

#End Region

#Region " Criteria "

#End Region

#Region " Constructors "

        Private Sub New()
        End Sub

#End Region

#Region " Data Access & Retrieval "

        Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            ' The list is unlocked and change events are muted only while lines are added; both
            ' flags are restored at the end.
            IsReadOnly = False
            RaiseListChangedEvents = False
            Do While edr.Read()
                Me.Add(AgedBalanceInfo.GetObject(edr))
            Loop
            ' The sum is taken before the total line is added, so every row with period 4 or less
            ' counts and the new line does not: rows of 100, 50, 0 and 25 give 175.
            Me.Add(AgedBalanceInfo.NewTotalBalanceLine(Me.Where(Function(obj) obj.Id <= 4).Sum(Function(obj) obj.Amount)))

            ' Remaining credit is credit minus the first Id 5 entry, the total line unless a
            ' fetched row already has period 5: credit 500 against 175 gives 325. No line is added
            ' when there is no Id 6 row or its amount is zero.
            If Me.Any(Function(obj) (obj.Id = 6) And obj.Amount <> 0D) Then
                Dim credit = Me.First(Function(obj) obj.Id = 6).Amount
                Me.Add(AgedBalanceInfo.NewRemainingCreditLine(credit - Me.First(Function(obj) obj.Id = 5).Amount))
            End If

            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

#End Region

    End Class
End Namespace
