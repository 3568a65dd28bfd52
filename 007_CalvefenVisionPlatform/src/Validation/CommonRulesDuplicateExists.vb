' Runs the duplicate-value lookup for the CommonRules duplicate checks as a CSLA command. The
' constructor stores table, column and id names with the values to search. DataPortal_Execute
' sends the values and ids as table-valued parameters and collects every matching value, and
' Exists reports whether any came back.
Imports Calvefen.Vision.Platform.Core.Data

Namespace Validation

Partial Public Class CommonRules

    <Serializable()>
    Public Class DuplicateExistsCommand
        Inherits Csla.CommandBase

        Public ReadOnly Property Exists As Boolean
            Get
                ' Meaningful only after the data portal has run the command; until then _Found is
                ' empty and Exists is False.
                Return _Found.Count > 0
            End Get
        End Property

        Public ReadOnly Property Found As List(Of String)
            Get
                Return _Found
            End Get
        End Property

        Private _TableName As String

        Private _FieldName As String

        Private _Values() As String

        Private _IdField As String

        Private _Ids() As Integer

        Private _TransType As Type

        Public Sub New(TableName As String, FieldName As String, Value As String, IdField As String, Id As Integer, Optional TransType As Type = Nothing)

            _TableName = TableName
            _FieldName = FieldName
            ' The single-value constructor wraps its value and id in one-element arrays, so
            ' DataPortal_Execute treats both constructors alike.
            _Values = {Value}
            _IdField = IdField
            _Ids = {Id}
            _TransType = TransType

        End Sub

        Public Sub New(TableName As String, FieldName As String, Values() As String, IdField As String, Ids() As Integer, Optional TransType As Type = Nothing)

            _TableName = TableName
            _FieldName = FieldName
            _Values = Values
            _IdField = IdField
            _Ids = Ids
            _TransType = TransType

        End Sub

        Private _Found As New List(Of String)

        Protected Overrides Sub DataPortal_Execute()

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text

                    Dim ValueParam As New DataTable
                    ValueParam.Columns.Add("ParamValue")
                    For i = 0 To _Values.Count - 1
                        ValueParam.Rows.Add(_Values(i))
                    Next
                    ' Values and ids travel as table-valued parameters of the database types
                    ' core.StringParam and core.IntParam, one row per element.
                    With cmd.Parameters.AddWithValue("@values", ValueParam)
                        .SqlDbType = SqlDbType.Structured
                        .TypeName = "[core].[StringParam]"
                    End With

                    Dim IdParam As New DataTable
                    IdParam.Columns.Add("ParamValue")
                    For i = 0 To _Ids.Count - 1
                        IdParam.Rows.Add(_Ids(i))
                    Next
                    With cmd.Parameters.AddWithValue("@ids", IdParam)
                        .SqlDbType = SqlDbType.Structured
                        .TypeName = "[core].[IntParam]"
                    End With

                    ' Table and field names are formatted into the text, so only values and ids
                    ' are parameters. DISTINCT returns each matching value once, however many rows
                    ' hold it, and NOLOCK lets uncommitted rows from other sessions count as
                    ' matches.
                    cmd.CommandText = String.Format("SELECT DISTINCT CAST({0} AS VARCHAR(MAX)) 
                                 FROM {1} T WITH (NOLOCK) 
                                 JOIN @values as V 
                                   ON {0} = V.ParamValue", _FieldName, _TableName)

                    ' Rows whose id column matches a supplied id are excluded only when no
                    ' TransType is set and an id column is named.
                    If _TransType Is Nothing AndAlso Not String.IsNullOrWhiteSpace(_IdField) Then
                        cmd.CommandText &= String.Format(" WHERE NOT EXISTS (SELECT 1 FROM @ids as I WHERE I.ParamValue = T.{0})", _IdField)
                    End If

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While dr.Read
                            ' Each match is collected as text; Exists turns True with the first
                            ' one.
                            _Found.Add(dr.GetString(0))
                        End While
                    End Using

                End Using
            End Using

        End Sub

    End Class

End Class

End Namespace
