' Holds one change-log row as a read-only CSLA child object that is filled once from a data reader
' and then only read. A caller inside the assembly puts an ExtendedSafeDataReader on a row and
' passes it to GetObject, and the data portal then runs Child_Fetch, which copies that row's
' columns into the registered properties through LoadProperty. Several properties take columns
' with other names, and two are derived: Field loses a trailing Id or ID before ToFriendlyName,
' and ChangedBy falls back to SQLUser when UserName is blank. Nothing in the class changes a value
' after the fetch.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions

Namespace Common.Enquiry
    ''' <summary>
    ''' Serializable lets the CSLA data portal copy the object across process or machine boundaries
    ''' along with its field values.
    ''' </summary>
    <Serializable()>
    Public Class ChangeLogInfo
        Inherits CalvefenReadOnlyBase(Of ChangeLogInfo)

#Region " Properties "

        ''' <summary>
        ''' The lambda only names the property, and CSLA keys the stored value by that name;
        ''' Child_Fetch writes through this field with LoadProperty and the getter reads it back
        ''' with GetProperty.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) =
            RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' Gets the Id of the change log entry.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _TriggerTypeProperty As PropertyInfo(Of String) =
        RegisterProperty(Of String)(Function(c) c.TriggerType)
        ''' <summary>
        ''' Gets the type of trigger
        ''' </summary>
        Public ReadOnly Property TriggerType As String
            Get
                Return GetProperty(_TriggerTypeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Filled from the CalcOldValue column, not from a column named OldValue.
        ''' </summary>
        Private Shared ReadOnly _OldValueProperty As PropertyInfo(Of String) =
        RegisterProperty(Of String)(Function(c) c.OldValue)
        ''' <summary>
        ''' Gets the old value
        ''' </summary>
        Public ReadOnly Property OldValue As String
            Get
                Return GetProperty(_OldValueProperty)
            End Get
        End Property

        ''' <summary>
        ''' Filled from CalcNewValue, the counterpart of CalcOldValue.
        ''' </summary>
        Private Shared ReadOnly _NewValueProperty As PropertyInfo(Of String) =
        RegisterProperty(Of String)(Function(c) c.NewValue)
        ''' <summary>
        ''' Gets the new value
        ''' </summary>
        Public ReadOnly Property NewValue As String
            Get
                Return GetProperty(_NewValueProperty)
            End Get
        End Property

        Private Shared ReadOnly _ParentCodeProperty As PropertyInfo(Of String) =
        RegisterProperty(Of String)(Function(c) c.ParentCode)
        ''' <summary>
        ''' Gets the parent code
        ''' </summary>
        Public ReadOnly Property ParentCode As String
            Get
                Return GetProperty(_ParentCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _ParentDescriptionProperty As PropertyInfo(Of String) =
        RegisterProperty(Of String)(Function(c) c.ParentDescription)
        ''' <summary>
        ''' Gets the parent description
        ''' </summary>
        Public ReadOnly Property ParentDescription As String
            Get
                Return GetProperty(_ParentDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Filled from the TableName column.
        ''' </summary>
        Private Shared ReadOnly _ObjectTypeProperty As PropertyInfo(Of String) =
        RegisterProperty(Of String)(Function(c) c.ObjectType)
        ''' <summary>
        ''' Gets the ObjectType
        ''' </summary>
        Public ReadOnly Property ObjectType As String
            Get
                Return GetProperty(_ObjectTypeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Child_Fetch reads this column with GetInteger and stores the number in this String
        ''' property.
        ''' </summary>
        Private Shared ReadOnly _PKValueProperty As PropertyInfo(Of String) =
        RegisterProperty(Of String)(Function(c) c.PKValue)
        ''' <summary>
        ''' Gets the PKValue
        ''' </summary>
        Public ReadOnly Property PKValue As String
            Get
                Return GetProperty(_PKValueProperty)
            End Get
        End Property

        Private Shared ReadOnly _FieldProperty As PropertyInfo(Of String) =
        RegisterProperty(Of String)(Function(c) c.Field)
        ''' <summary>
        ''' Gets Field
        ''' </summary>
        Public ReadOnly Property Field As String
            Get
                Return GetProperty(_FieldProperty)
            End Get
        End Property

        ''' <summary>
        ''' Filled from the UpdateTime column; unlike the other fields, this one has no Property
        ''' suffix, so search for _ChangeTime when changing it.
        ''' </summary>
        Private Shared ReadOnly _ChangeTime As PropertyInfo(Of DateTime) =
        RegisterProperty(Of DateTime)(Function(c) c.ChangeTime)
        ''' <summary>
        ''' Gets the Change updatetime
        ''' </summary>
        Public ReadOnly Property ChangeTime As DateTime
            Get
                Return GetProperty(_ChangeTime)
            End Get
        End Property

        ''' <summary>
        ''' Filled from the TreeLevel column.
        ''' </summary>
        Private Shared ReadOnly _LevelProperty As PropertyInfo(Of Integer) =
        RegisterProperty(Of Integer)(Function(c) c.Level)
        ''' <summary>
        ''' Gets the Level
        ''' </summary>
        Public ReadOnly Property Level As Integer
            Get
                Return GetProperty(_LevelProperty)
            End Get
        End Property

        ''' <summary>
        ''' Holds UserName, or SQLUser when UserName is empty or whitespace; see Child_Fetch.
        ''' </summary>
        Private Shared ReadOnly _ChangedByProperty As PropertyInfo(Of String) =
        RegisterProperty(Of String)(Function(c) c.ChangedBy)
        ''' <summary>
        ''' Gets Userwho made the change
        ''' </summary>
        Public ReadOnly Property ChangedBy As String
            Get
                Return GetProperty(_ChangedByProperty)
            End Get
        End Property

        Private Shared ReadOnly _MachineNameProperty As PropertyInfo(Of String) =
        RegisterProperty(Of String)(Function(c) c.MachineName)
        ''' <summary>
        ''' Gets Machine name where the changes were made
        ''' </summary>
        Public ReadOnly Property MachineName As String
            Get
                Return GetProperty(_MachineNameProperty)
            End Get
        End Property

        Private Shared ReadOnly _UpdateTypeProperty As PropertyInfo(Of String) =
         RegisterProperty(Of String)(Function(o) o.UpdateType)
        ''' <summary>
        ''' gets the UpdateType
        ''' </summary>
        Public ReadOnly Property UpdateType As String
            Get
                Return GetProperty(_UpdateTypeProperty)
            End Get
        End Property

        Private Shared ReadOnly _RootTypeProperty As PropertyInfo(Of String) =
           RegisterProperty(Of String)(Function(o) o.RootType)
        ''' <summary>
        ''' gets the RootType
        ''' </summary>
        Public ReadOnly Property RootType As String
            Get
                Return GetProperty(_RootTypeProperty)
            End Get
        End Property

#End Region

#Region " Constructors "
        ''' <summary>
        ''' Private, so instances come only through GetObject; the data portal can still construct
        ''' the object through reflection.
        ''' </summary>
        Private Sub New()
            ' prevent direct creation
        End Sub


#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Friend limits callers to this assembly. FetchChild creates the object and calls
        ''' Child_Fetch with the same reader, so the reader must already be on the row to load, and
        ''' this method does not advance it.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As ChangeLogInfo
            Return DataPortal.FetchChild(Of ChangeLogInfo)(edr)
        End Function

        ''' <summary>
        ''' Every read is by column name, so the column order in the caller's query does not matter,
        ''' only that these names are present.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                LoadProperty(_IdProperty, 0)
                LoadProperty(_TriggerTypeProperty, .GetString("TriggerType"))
                LoadProperty(_OldValueProperty, .GetString("CalcOldValue"))
                LoadProperty(_NewValueProperty, .GetString("CalcNewValue"))
                LoadProperty(_ParentCodeProperty, .GetString("ParentCode"))
                LoadProperty(_ParentDescriptionProperty, .GetString("ParentDescription"))
                LoadProperty(_ObjectTypeProperty, .GetString("TableName"))
                LoadProperty(_PKValueProperty, .GetInteger("PKValue"))
                ' A trailing "Id" or "ID" (capital I) is cut off before ToFriendlyName,
                ' e.g. "CustomerId" becomes "Customer". A field named just "Id" is cut to an empty
                ' string.
                If .GetString("FieldName").EndsWith("Id", StringComparison.Ordinal) OrElse .GetString("FieldName").EndsWith("ID", StringComparison.Ordinal) Then
                    ' Length - 2 drops exactly the two suffix characters: "OrderID" has length 7,
                    ' so Substring(0, 5) gives "Order" before ToFriendlyName. The comparison is
                    ' ordinal, so a lowercase ending, as in "Paid", keeps the name whole.
                    LoadProperty(_FieldProperty, .GetString("FieldName").Substring(0, .GetString("FieldName").Length - 2).ToFriendlyName())
                Else
                    ' Names without the suffix go to ToFriendlyName unchanged.
                    LoadProperty(_FieldProperty, .GetString("FieldName").ToFriendlyName())
                End If
                LoadProperty(_ChangeTime, .GetDateTime("UpdateTime"))
                LoadProperty(_LevelProperty, .GetInteger("TreeLevel"))
                LoadProperty(_UpdateTypeProperty, .GetString("UpdateType"))
                LoadProperty(_MachineNameProperty, .GetString("MachineName"))
                ' IsNullOrWhiteSpace treats null, empty and blank the same way, so a UserName of "
                ' " also falls back to SQLUser.
                If String.IsNullOrWhiteSpace(.GetString("UserName")) Then
                    LoadProperty(_ChangedByProperty, .GetString("SQLUser"))
                Else
                    LoadProperty(_ChangedByProperty, .GetString("UserName"))
                End If
            End With
        End Sub

#End Region

    End Class

End Namespace
