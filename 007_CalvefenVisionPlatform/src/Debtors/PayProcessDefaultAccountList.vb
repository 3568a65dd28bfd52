' Holds an editable child list of pay-and-process default accounts. It is loaded from
' dr.PayProcessDefault ordered by SortOrder, then Description. Whenever an item's payment type
' changes, or items are added or removed, every item's rules are re-run so that rules comparing
' items stay current. Removing an item is refused once posted transactions use it.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Debtors

    <Serializable()> _
    Public Class PayProcessDefaultAccountList
        Inherits CalvefenBusinessListBase(Of PayProcessDefaultAccountList, PayProcessDefaultAccount)

        ''' <summary>
        ''' The data portal creates the new child. Add raises ItemAdded, which makes OnListChanged
        ''' recheck every item's rules.
        ''' </summary>
        Protected Overrides Function AddNewCore() As Object
            Dim paymentDefaultAccount As PayProcessDefaultAccount = DataPortal.CreateChild(Of PayProcessDefaultAccount)()
            Add(paymentDefaultAccount)
            Return paymentDefaultAccount
        End Function

        ''' <summary>
        ''' Returns the immediate Parent and does not walk further up the object tree.
        ''' </summary>
        Public Function RootParent() As Csla.Core.IParent
            Return MyBase.Parent
        End Function

        Protected Overrides Sub OnChildChanged(e As Csla.Core.ChildChangedEventArgs)
            ' Only PaymentType changes trigger this. Each item then re-runs the rules for that one
            ' property.
            If Not e.PropertyChangedArgs Is Nothing AndAlso e.PropertyChangedArgs.PropertyName.Equals(PayProcessDefaultAccount._PaymentTypeProperty.Name) Then
                Me.ToList().ForEach(Sub(o) o.CheckRules(e.PropertyChangedArgs.PropertyName))
            End If
            MyBase.OnChildChanged(e)
        End Sub

        Protected Overrides Sub OnListChanged(e As System.ComponentModel.ListChangedEventArgs)
            ' Additions and deletions re-run all rules on each item in the list as it stands after
            ' the change.
            If e.ListChangedType = System.ComponentModel.ListChangedType.ItemDeleted OrElse e.ListChangedType = System.ComponentModel.ListChangedType.ItemAdded Then
                Me.ToList().ForEach(Sub(o) o.CheckRules())
            End If
            MyBase.OnListChanged(e)
        End Sub

        Protected Overrides Sub RemoveItem(index As Integer)
            ' The transaction check runs before removal. If it throws, the list is left unchanged.
            If Validation.HasTransactionsRule.TransactionsExist(GetType(PayProcessDefaultAccount), Me(index).Id) Then
                Throw New InvalidOperationException("Cannot remove this Pay & Process Default Account because transactions have been posted using it.")
            End If
            MyBase.RemoveItem(index)
        End Sub


#Region " Factory Methods "

        Private Sub New()
            ' Disallow direct creation
        End Sub

        Public Shared Function GetList() As PayProcessDefaultAccountList
            Return DataPortal.FetchChild(Of PayProcessDefaultAccountList)()
        End Function

#End Region

#Region " Data Selection "

        Private Overloads Sub Child_Create()
            MyBase.Child_Create()
        End Sub

        Private Overloads Sub Child_Fetch()
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    ' Table and column names are fixed literals formatted into the SQL, with no
                    ' parameters.
                    cmd.CommandText = String.Format("SELECT * FROM {0} ORDER BY {1} ASC, {2} ASC ", _
                                                      "[dr].[PayProcessDefault]", "SortOrder", "Description")

                    ' Each row becomes one child, added in query order.
                    Using sdr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While sdr.Read
                            Add(PayProcessDefaultAccount.GetObject(sdr))
                        End While
                    End Using
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' The parameters are ignored and the base update is called without them.
        ''' </summary>
        Protected Overloads Overrides Sub Child_Update(ParamArray parameters() As Object)
            MyBase.Child_Update()
        End Sub

#End Region

    End Class

End Namespace
