' Represents one selectable value of an extended property group as a CSLA child object, holding
' the value text, the text it was last loaded or saved under, and a default flag. Instances come
' only from the data portal factory methods and live in an ExtendedPropertyGroupValueList, whose
' members the validation rules inspect. When the parent group item saves, the insert, update or
' delete child methods run stored procedures keyed by the parent's Id and the remembered old
' value.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Validation

Namespace Admin

    <Serializable()>
    Public Class ExtendedPropertyGroupValue
        Inherits CalvefenGeneralBusinessBase(Of ExtendedPropertyGroupValue)

#Region "Properties and variables"

        ''' <summary>
        ''' Every instance reports -1, so the Id carries no per-row identity; stored rows are
        ''' addressed by parent Id and value text instead.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return -1
            End Get
        End Property

        Private Shared ValueProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("Value", "Value"))
        ''' <summary>
        ''' The value option.
        ''' </summary>
        <Required>
        <StringLength(150)>
        Public Property Value() As String
            Get
                Return GetProperty(ValueProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(ValueProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Loaded from the stored Value column on fetch and refreshed after each merge, it records
        ''' the text the database row currently has, so an edited Value can still locate its row.
        ''' </summary>
        Private Shared OldValueProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)(NameOf(OldValue), "OldValue"))
        ''' <summary>
        ''' The original value used to find this value.
        ''' </summary>
        Public ReadOnly Property OldValue() As String
            Get
                Return GetProperty(OldValueProperty)
            End Get
        End Property

        Private Shared IsDefaultProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(New PropertyInfo(Of Boolean)(NameOf(IsDefault), "IsDefault"))
        ''' <summary>
        ''' Determines if this is the default value or not.
        ''' </summary>
        Public Property IsDefault() As Boolean
            Get
                Return GetProperty(IsDefaultProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(IsDefaultProperty, value)
            End Set
        End Property

#End Region

#Region "Rules"

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ' Each rule is tied to the property it checks, so it runs when that property is set;
            ' both rules read siblings through Parent and pass while the item is detached.
            ValidationRules.AddRule(AddressOf UniqueValuesRequired, ValueProperty)
            ValidationRules.AddRule(AddressOf SingleDefaultOnly, IsDefaultProperty)
        End Sub

        ''' <summary>
        ''' Fails when another member of the same list holds an identical Value; for example, with
        ''' Red and Blue in the list, changing Blue to Red sets the description and returns False.
        ''' </summary>
        Private Shared Function UniqueValuesRequired(ByVal target As ExtendedPropertyGroupValue, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If (target.Parent Is Nothing) Then
                Return True
            End If
            Dim valuesList As ExtendedPropertyGroupValueList = target.Parent

            For Each prop In valuesList
                If (prop.Value = target.Value AndAlso Not prop.Equals(target)) Then
                    e.Description = "This value is already in use"
                    Return False
                End If
            Next

            Return True
        End Function

        ''' <summary>
        ''' Always returns True: rather than reporting an error, it keeps a single default by
        ''' clearing IsDefault on every sibling when this item becomes default.
        ''' </summary>
        Private Shared Function SingleDefaultOnly(ByVal target As ExtendedPropertyGroupValue, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If (target.Parent Is Nothing) Then
                Return True
            End If
            Dim valuesList As ExtendedPropertyGroupValueList = target.Parent

            If (Not target.IsDefault) Then
                Return True
            End If

            For Each prop In valuesList
                If (Not prop.Equals(target)) Then
                    ' Setting False reruns this rule on the sibling, which returns at the
                    ' IsDefault check, so the clearing does not recurse.
                    prop.IsDefault = False
                End If
            Next

            Return True
        End Function

#End Region

#Region "Factory Methods"

        Friend Shared Function NewEnumeratedValue() As ExtendedPropertyGroupValue
            Return DataPortal.CreateChild(Of ExtendedPropertyGroupValue)()
        End Function

        Friend Shared Function GetEnumeratedValue(ByVal dr As ExtendedSafeDataReader) As ExtendedPropertyGroupValue
            Return DataPortal.FetchChild(Of ExtendedPropertyGroupValue)(dr)
        End Function

        ''' <summary>
        ''' The private constructor leaves the data portal factories as the only way to create
        ''' instances.
        ''' </summary>
        Private Sub New()
            DisableIEditableObject = True
        End Sub

#End Region

#Region "Data Access"

        Private Overloads Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)
            With dr
                LoadProperty(ValueProperty, .GetString("Value"))
                ' Both properties load from the same column, so a freshly fetched item has Value
                ' equal to OldValue.
                LoadProperty(OldValueProperty, .GetString("Value"))
                LoadProperty(IsDefaultProperty, .GetBoolean("IsDefault"))
            End With
        End Sub

        Private Overloads Sub Child_Insert(ByVal Parent As ExtendedPropertyTemplateGroupItem)
            DoInsertUpdate(Parent)
        End Sub

        Private Overloads Sub Child_Update(ByVal Parent As ExtendedPropertyTemplateGroupItem)
            DoInsertUpdate(Parent)
        End Sub

        ''' <summary>
        ''' Deletes by OldValue rather than Value, so an item whose text was edited but never saved
        ''' still targets the stored row.
        ''' </summary>
        Private Overloads Sub Child_DeleteSelf(ByVal Parent As ExtendedPropertyTemplateGroupItem)
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[admin].[deleteExtendedPropertyGroupValue]"

                    With cmd
                        .Parameters.AddWithValue("@ExtendedPropertyTemplateGroupItemId", Parent.Id)
                        .Parameters.AddWithValue("@Value", OldValue)
                        .ExecuteNonQuery()
                    End With
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Insert and update share one merge procedure, which receives the parent's Id together
        ''' with both the new and the old value text.
        ''' </summary>
        Private Sub DoInsertUpdate(ByVal Parent As ExtendedPropertyTemplateGroupItem)
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[admin].[mergeExtendedPropertyGroupValue]"

                    With cmd
                        .Parameters.AddWithValue("@ExtendedPropertyTemplateGroupItemId", Parent.Id)
                        .Parameters.AddWithValue("@Value", Value)
                        .Parameters.AddWithValue("@OldValue", OldValue)
                        .Parameters.AddWithValue("@IsDefault", IsDefault)

                        .ExecuteNonQuery()
                    End With
                End Using
                ' After a successful merge the saved Value becomes the new OldValue, so a later
                ' update or delete uses the current text; if ExecuteNonQuery throws, this line is
                ' skipped and OldValue keeps the prior text.
                LoadProperty(OldValueProperty, Value)
            End Using
        End Sub

#End Region

    End Class
End Namespace
