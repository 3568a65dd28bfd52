' Reads every row of [core].[TransactionType] once and keeps it as a shared, read-only list of
' TransactionType values paired with their full names. GetList triggers the fetch through the CSLA
' data portal on its first call and hands back the cached instance afterwards. The private
' constructor forces callers through that method.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data

Namespace Core.Enumerations
Public Class TransactionTypeInfoList
    Inherits NameValueListBase(Of TransactionType, String)
#Region " Factory Method "

    Private Shared _instance As TransactionTypeInfoList = Nothing

    Public Shared Function GetList() As TransactionTypeInfoList

        ' A failed fetch leaves _instance as Nothing, so the database is queried again on the next
        ' call.
        If _instance Is Nothing Then
            _instance = DataPortal.Fetch(Of TransactionTypeInfoList)()
        End If

        Return _instance

    End Function

#End Region

#Region " Constructor "

    Private Sub New()

    End Sub

#End Region

#Region " Data Access "

    Protected Overloads Sub DataPortal_Fetch()

        Me.RaiseListChangedEvents = False
        IsReadOnly = False

        Using mgr As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlCommand = mgr.Connection.CreateCommand
                cmd.CommandType = CommandType.Text

                cmd.CommandText = String.Format("SELECT {0}, {1} " + vbCrLf +
                                                   "FROM {2}",
                                                   "TransactionTypeId",
                                                   "TransactionTypeFullName",
                                                   "[core].[TransactionType]")

                Using reader As New ExtendedSafeDataReader(cmd.ExecuteReader)
                    With reader
                        While .Read
                            ' Each row becomes one pair: TransactionTypeId is read as a
                            ' TransactionType value and TransactionTypeFullName as its display
                            ' text.
                            Add(New NameValuePair(.GetEnum(Of TransactionType)("TransactionTypeId"),
                                                       .GetString("TransactionTypeFullName")))
                        End While
                    End With
                End Using

            End Using
        End Using

        IsReadOnly = True

        Me.RaiseListChangedEvents = True

    End Sub

#End Region

End Class
End Namespace
