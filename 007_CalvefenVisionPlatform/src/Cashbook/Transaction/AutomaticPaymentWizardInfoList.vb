' Builds the list of lines for an automatic payment wizard by running a stored procedure with a
' due date, an optional prompt payment date, two inclusion flags and three filter lists, adding
' one child per returned row. GetList goes through the CSLA data portal's child fetch, which
' invokes Child_Fetch. RootParent reaches the owning wizard through the list's parent, and
' IsIncludedValid checks only the lines marked for inclusion.
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions

Namespace Cashbook.Transaction

<Serializable()> _
Public Class AutomaticPaymentWizardInfoList
    Inherits Core.CalvefenBusinessListBase(Of AutomaticPaymentWizardInfoList, AutomaticPaymentWizardInfo)
    Implements IAutomaticPaymentWizardLineList


#Region " Business Methods "

    Public Function IsIncludedValid() As Boolean
        ' Lines not marked Include are ignored even when invalid, and an empty list returns True.
        Return Not Me.Any(Function(obj) obj.Include = True AndAlso obj.IsValid = False)
    End Function

    Public ReadOnly Property RootParent() As AutomaticPaymentWizard Implements IAutomaticPaymentWizardLineList.RootParent
        Get
            ' DirectCast throws InvalidCastException if the parent is some other type.
            Return DirectCast(Me.Parent, AutomaticPaymentWizard)
        End Get
    End Property

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Private, so instances come only from the data portal via GetList.
    ''' </summary>
    Private Sub New()

    End Sub

    Public Shared Function GetList(ByVal dueByDate As Date, ByVal suppliers As String, ByVal groups As String, ByVal sortCodes As String, ByVal promptPaymentDate As Date?, ByVal includeSuppliersWithoutTaxNumbers As Boolean, ByVal includeSuppliersWithoutBankingDetails As Boolean) As AutomaticPaymentWizardInfoList

        Return DataPortal.FetchChild(Of AutomaticPaymentWizardInfoList)(dueByDate, suppliers, groups, sortCodes, promptPaymentDate, includeSuppliersWithoutTaxNumbers, includeSuppliersWithoutBankingDetails)

    End Function

    Private Sub Child_Fetch(ByVal dueByDate As Date, ByVal suppliers As String, ByVal groups As String, _
                            ByVal sortCodes As String, ByVal promptPaymentDate As Date?, _
                            ByVal includeSuppliersWithoutTaxNumbers As Boolean, ByVal includeSuppliersWithoutBankingDetails As Boolean)

        ' Event raising is off during the bulk load so each Add raises no ListChanged, and it is
        ' restored after the connection is released.
        Me.RaiseListChangedEvents = False
        Using cm As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlCommand = cm.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[cb].[getAutomaticPaymentWizard]"
                cmd.Parameters.AddWithValue("@DueByDate", dueByDate)
                cmd.Parameters.AddWithValue("@IncludeSuppliersWithoutTaxNumbers", includeSuppliersWithoutTaxNumbers)
                cmd.Parameters.AddWithValue("@IncludeSuppliersWithoutBankingDetails", includeSuppliersWithoutBankingDetails)
                ' Without a value, the parameter is left off entirely rather than sent as null.
                If (promptPaymentDate.HasValue) Then
                    cmd.Parameters.AddWithValue("@PromptPaymentDate", promptPaymentDate.Value)
                End If
                cmd.Parameters.AddTableParameter("@SupplierId", suppliers)
                cmd.Parameters.AddTableParameter("@GroupId", groups)
                cmd.Parameters.AddTableParameter("@SortCodeId", sortCodes)
                Using dr As ExtendedSafeDataReader = New ExtendedSafeDataReader(cmd.ExecuteReader())
                    While dr.Read()
                        ' Each row becomes one child, in the order the procedure returns them.
                        Me.Add(AutomaticPaymentWizardInfo.GetObject(dr))
                    End While
                End Using
            End Using
        End Using
        Me.RaiseListChangedEvents = True
    End Sub

#End Region

End Class

End Namespace
