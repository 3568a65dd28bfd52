' Holds all custom fields of one object and moves them to and from the database. Fetching runs a
' stored procedure that returns definition rows first and stored values second, and that reports
' the values table through an output parameter. Saving sends both insert and update through
' DoInsertUpdate, which writes one row keyed by the parent's ParentID with one SQL parameter per
' field. ObjectType, set during fetch, is what each item uses to load its enumeration values.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Data.SqlClient
Imports System.Linq
Imports System.Text.RegularExpressions
Imports Calvefen.Vision.Platform.Extensions

Namespace Core.ExtendedProperties

  <Serializable>
  Public Class ExtendedPropertyList
    Inherits CalvefenBusinessListBase(Of ExtendedPropertyList, ExtendedProperty)

    Default Public Overloads ReadOnly Property Item(Name As String) As ExtendedProperty
      Get
        ' Matches case-insensitively under the current culture, returns the first match, and
        ' returns Nothing when no field has that name.
        Return Me.FirstOrDefault(Function(tmp) tmp.Name.Equals(Name, StringComparison.CurrentCultureIgnoreCase))
      End Get
    End Property

    Friend ReadOnly Property ObjectType() As String
      Get
        Return _ObjectType
      End Get
    End Property
    Private _ObjectType As String = String.Empty

    Friend ReadOnly Property TableName() As String
      Get
        Return _TableName
      End Get
    End Property
    ''' <summary>
    ''' Stays empty unless the fetch returns a non-null table name. DoInsertUpdate writes to this
    ''' table.
    ''' </summary>
    Private _TableName As String = String.Empty

#Region " Copying "

    Public Sub CopyExtendedProperties(source As IExtendedProperty)
      If source.ExtendedProperties IsNot Nothing Then
        ' Copies values from the source object into this list by field name using VB string
        ' equality. Fields the source lacks keep their values, and each copy goes through
        ' ObjectValue, so parsing and rules apply.
        For Each sourceCustomField As ExtendedProperty In Me
          Dim targetCustomField = source.ExtendedProperties.FirstOrDefault(Function(c) c.Name = sourceCustomField.Name)
          If targetCustomField IsNot Nothing Then
            sourceCustomField.ObjectValue = targetCustomField.ObjectValue
          End If
        Next
      End If
    End Sub

#End Region

#Region "Factory Methods"

    Public Shared Function GetList(ObjectType As String, ObjectId As Integer) As ExtendedPropertyList
      Return DataPortal.FetchChild(Of ExtendedPropertyList)(ObjectType, ObjectId)
    End Function

    Public Shared Sub ArchiveCustomFields(parent As IExtendedProperty, TransactionType As String)
      ' Passes the parent's ParentID and the given transaction type to the archive procedure,
      ' together with a fixed application key.
      Using db As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

        Using cmd = db.Connection.CreateCommand()

          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[admin].[archiveExtendedProperties]"

          With cmd
            .Parameters.Clear()
            .Parameters.AddWithValue("@ObjectId", parent.ParentID)
            .Parameters.AddWithValue("@ObjectType", TransactionType)
            .Parameters.AddWithValue("@ApplicationKey", "Vision453609U")
            .ExecuteNonQuery()
          End With
        End Using
      End Using

    End Sub

#End Region

#Region "Data Update Methods"

    Private Sub Child_Update(parent As IExtendedProperty)
      ' Every insert and update overload, with or without isPosted, goes to the same routine,
      ' which decides between INSERT and UPDATE for itself.
      Me.DoInsertUpdate(parent)
    End Sub

    Private Sub Child_Insert(parent As IExtendedProperty)
      Me.DoInsertUpdate(parent)
    End Sub

    Private Sub Child_Update(parent As IExtendedProperty, isPosted As Boolean)
      Me.DoInsertUpdate(parent)
    End Sub

    Private Sub Child_Insert(parent As IExtendedProperty, isPosted As Boolean)
      Me.DoInsertUpdate(parent)
    End Sub

#End Region

    Private Sub New()

    End Sub

#Region " Data Access "

    Private Sub Child_Fetch(ObjectType As String, ObjectId As Integer)

      _ObjectType = ObjectType

      Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd = cm.Connection.CreateCommand()
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[admin].[getExtendedProperties]"
          cmd.Parameters.AddWithValue("@ObjectType", ObjectType)
          cmd.Parameters.AddWithValue("@ObjectId", ObjectId)

          Dim tableNameParameter As SqlParameter = New SqlParameter("@TableName", SqlDbType.NVarChar, 75)
          tableNameParameter.Direction = ParameterDirection.Output
          cmd.Parameters.Add(tableNameParameter)

          Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader())

            ' Each row of the first result set becomes one field definition, loaded at its default
            ' value.
            While dr.Read()
              Me.Add(DataPortal.FetchChild(Of ExtendedProperty)(dr))
            End While

            dr.NextResult()

            ' In each row of the second result set, every field reads the column named after it. A
            ' value other than Nothing is applied through InitialValue and ObjectValue, and the
            ' field is then marked clean.
            While dr.Read()
              For Each cf As ExtendedProperty In Me
                Dim value As Object = dr.GetValue(cf.Name)

                If value IsNot Nothing Then
                  cf.InitialValue = value
                  cf.ObjectValue = value
                  cf.MarkAsClean()
                End If
              Next
            End While
          End Using

          ' The output parameter is read after the reader is disposed, because ADO.NET fills
          ' output parameters only once the reader is closed.
          If Not IsDBNull(tableNameParameter.Value) Then
            _TableName = CType(tableNameParameter.Value, String)
          End If

        End Using
      End Using

    End Sub

    Private Sub DoInsertUpdate(parent As IExtendedProperty)
      ' An empty list writes nothing.
      If Me.Count = 0 Then Return

      Using db As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd = db.Connection.CreateCommand()
          Dim updateFormat As String = "UPDATE {0} SET {1} WHERE ObjectId = {2}"
          Dim insertFormat As String = "INSERT INTO {0} ({1}) VALUES ({2})"
          Dim UpdatePart As String = ""
          Dim InsertPart As String = "ObjectID"
          Dim InsertValue As String = $"{parent.ParentID}"
          Dim statement As String = ""

          cmd.CommandType = CommandType.Text

          ' An existing row for this ParentID selects UPDATE; otherwise INSERT.
          Dim count As Integer = ScalarCommand.Execute(Of Integer)($"SELECT COUNT(1) FROM {TableName} WHERE ObjectId = {parent.ParentID}")

          If count > 0 Then
            For Each customField As ExtendedProperty In Me
              If UpdatePart.Length > 0 Then
                ' Column names are bracketed with "]" doubled. For fields "Colour" and "Size" and
                ' ParentID 42 this yields "UPDATE tbl SET [Colour] = @Colour, [Size] = @Size WHERE
                ' ObjectId = 42".
                UpdatePart = String.Format("{0}, [{1}] = @{2}", UpdatePart, customField.Name.Replace("]", "]]"), FormatParameterName(customField.Name))
              Else
                UpdatePart = String.Format("[{0}] = @{1}", customField.Name.Replace("]", "]]"), FormatParameterName(customField.Name))
              End If
              customField.MarkAsClean()
            Next
            statement = String.Format(updateFormat, TableName, UpdatePart, parent.ParentID)
          Else
            For Each customField As ExtendedProperty In Me
              ' ObjectID comes first, then one column per field, with values in the same order.
              ' For example: "INSERT INTO tbl (ObjectID, [Colour]) VALUES (42, @Colour)".
              InsertPart = String.Format("{0}, [{1}]", InsertPart, customField.Name.Replace("]", "]]"))
              InsertValue = String.Format("{0}, @{1}", InsertValue, FormatParameterName(customField.Name))
            Next
            statement = String.Format(insertFormat, TableName, InsertPart, InsertValue)
          End If

          cmd.CommandText = statement

          For Each customField As ExtendedProperty In Me
            If customField.Type = ExtendedPropertyType.Decimal OrElse customField.Type = ExtendedPropertyType.Integer Then
              ' A null numeric value is saved as 0, and any other null is saved as DBNull.
              cmd.Parameters.AddWithValue($"@{FormatParameterName(customField.Name)}", If(customField.ObjectValue, 0))
            Else
              cmd.Parameters.AddWithValue($"@{FormatParameterName(customField.Name)}", If(customField.ObjectValue, DBNull.Value))
            End If
            customField.MarkAsClean()
          Next
          cmd.ExecuteNonQuery()
        End Using
      End Using

    End Sub

    Private Function FormatParameterName(name As String) As String
      ' Removes every character other than letters, digits and underscore from the ToFieldName
      ' result. Two field names that reduce to the same text produce the same parameter name.
      Return Regex.Replace(name.ToFieldName(), "[^\w\d]", String.Empty)
    End Function

#End Region

  End Class

End Namespace
