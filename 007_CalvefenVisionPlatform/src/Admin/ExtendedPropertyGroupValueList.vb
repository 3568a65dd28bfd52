' Holds the editable collection of values for one extended property group item, loading all rows
' for the parent's Id in one query and offering helpers to add values and read the default. Items
' are created through the child factory methods and added to this list, which lets their
' validation rules see their siblings.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core.Data

Namespace Admin

    <Serializable()>
    Public Class ExtendedPropertyGroupValueList
        Inherits Core.CalvefenBusinessListBase(Of ExtendedPropertyGroupValueList, ExtendedPropertyGroupValue)

#Region "Properties and variables"

        Protected Overrides Function AddNewCore() As Object
            Dim item = ExtendedPropertyGroupValue.NewEnumeratedValue()
            MyBase.Add(item)
            Return item
        End Function

        Public Overloads Function AddNew(ByVal Value As String) As ExtendedPropertyGroupValue
            Return AddNew(Value, False)
        End Function

        Public Overloads Function AddNew(ByVal Value As String, ByVal IsDefault As Boolean) As ExtendedPropertyGroupValue
            Dim item = ExtendedPropertyGroupValue.NewEnumeratedValue()
            ' The item is added before its properties are set, so its Parent is already this list
            ' when the uniqueness and single-default rules run on assignment.
            MyBase.Add(item)
            item.Value = Value
            item.IsDefault = IsDefault
            Return item
        End Function

        ''' <summary>
        ''' Returns the Value of the first item flagged as default, or an empty string when none is.
        ''' </summary>
        Public Function GetDefaultValue() As String
            For Each value In Me
                If (value.IsDefault) Then
                    Return value.Value
                End If
            Next

            Return String.Empty
        End Function

#End Region

#Region "Factory Methods"

        Private Sub New()
            MyBase.New()
            AllowNew = True
            AllowEdit = True
            AllowRemove = True
        End Sub

#End Region

#Region "Data Access"

        Private Sub Child_Fetch(ByVal parent As ExtendedPropertyTemplateGroupItem)
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand

                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @Id", "[admin].[ExtendedPropertyGroupValue]", "ExtendedPropertyTemplateGroupItemId")
                    cmd.Parameters.AddWithValue("@Id", parent.Id)

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        ' List change notifications are suppressed while rows load, so bound views
                        ' are not notified once per row.
                        Me.RaiseListChangedEvents = False
                        While dr.Read
                            MyBase.Add(ExtendedPropertyGroupValue.GetEnumeratedValue(dr))
                        End While
                        Me.RaiseListChangedEvents = True
                    End Using
                End Using
            End Using
        End Sub

#End Region

    End Class

End Namespace
