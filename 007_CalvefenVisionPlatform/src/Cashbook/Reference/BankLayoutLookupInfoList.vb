Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Cashbook.Reference

    ''' <summary>
    ''' One bank file layout, as a lookup entry.
    ''' </summary>
    <Serializable()>
    Public Class BankLayoutLookupInfo
        Inherits CalvefenReadOnlyBase(Of BankLayoutLookupInfo)

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Sub New()
        End Sub

        Friend Shared Function GetObject(edr As ExtendedSafeDataReader) As BankLayoutLookupInfo
            Return DataPortal.FetchChild(Of BankLayoutLookupInfo)(edr)
        End Function

        Private Sub Child_Fetch(edr As ExtendedSafeDataReader)
            LoadProperty(_IdProperty, edr.GetInteger("BankLayoutId"))
        End Sub

    End Class

    ''' <summary>
    ''' Every bank file layout.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class BankLayoutLookupInfoList
        Inherits CalvefenReadOnlyListBase(Of BankLayoutLookupInfoList, BankLayoutLookupInfo)

        Private Sub New()
        End Sub

        Public Shared Function GetList() As BankLayoutLookupInfoList
            Return DataPortal.Fetch(Of BankLayoutLookupInfoList)()
        End Function

        Private Overloads Sub DataPortal_Fetch()
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = "SELECT BankLayoutId FROM [cb].[BankLayout]"
                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        Do While dr.Read
                            Me.Add(BankLayoutLookupInfo.GetObject(dr))
                        Loop
                    End Using
                End Using
            End Using
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub

    End Class

End Namespace
