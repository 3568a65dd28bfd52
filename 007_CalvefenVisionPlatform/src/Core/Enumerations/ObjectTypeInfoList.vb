' Loads the object type lookup from the [core].[ObjectType] table into a read-only list that pairs
' each ObjectType value with its full name, and caches it for the rest of the process. The
' constructor is private, so GetList is the only way in. Its first call runs DataPortal_Fetch
' through the CSLA data portal and stores the result in a shared field. Every later call returns
' that same instance without touching the database.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data

Namespace Core.Enumerations
Public Class ObjectTypeInfoList
    Inherits NameValueListBase(Of ObjectType, String)

#Region " Factory Method "

    Private Shared _instance As ObjectTypeInfoList = Nothing

    Public Shared Function GetList() As ObjectTypeInfoList

        ' If the fetch throws, _instance stays Nothing, so the next call tries the database again.
        If _instance Is Nothing Then
            _instance = DataPortal.Fetch(Of ObjectTypeInfoList)()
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

        ' Change notifications are turned off while rows are added. IsReadOnly is lifted because
        ' the base list rejects Add while it is read only. Both are restored once the reader is
        ' drained.
        Me.RaiseListChangedEvents = False
        IsReadOnly = False

        Using mgr As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlCommand = mgr.Connection.CreateCommand
                cmd.CommandType = CommandType.Text

                cmd.CommandText = [String].Format("SELECT {0}, {1} " + vbCrLf + _
                                                                "															FROM {2}", _
                                                                                     "ObjectTypeId", _
                                                                                     "ObjectTypeFullName", _
                                                                                     "[core].[ObjectType]")

                Using reader As New ExtendedSafeDataReader(cmd.ExecuteReader)
                    With reader
                        While .Read
                            Add(New NameValuePair(.GetEnum(Of ObjectType)("ObjectTypeId"), _
                                                                             .GetString("ObjectTypeFullName")))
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
