Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core.Interfaces

Namespace Core.Data

    ''' <summary>
    ''' Serializable so the data portal can carry the command, with its query, parameters and
    ''' result, to wherever DataPortal_Execute runs and back.
    ''' </summary>
    <Serializable>
    Public Class ScalarCommand : Inherits CommandBase

#Region " Properties And Methods "

        Private _Value As Object  'should be serialized

        Public ReadOnly Property Value As Object
            Get
                Return _Value
            End Get
        End Property

        Private _Parameters As Dictionary(Of String, Object)  'should be serialized

        Public ReadOnly Property Parameters As Dictionary(Of String, Object)
            Get
                Return _Parameters
            End Get

        End Property

        Private _Query As String  'should be serialized

        Public ReadOnly Property Query As String
            Get
                Return _Query
            End Get
        End Property

        Private _RequiredType As Type = Nothing  'should be serialized

        Public ReadOnly Property RequiredType As Type
            Get
                Return _RequiredType
            End Get
        End Property

        ''' <summary>
        ''' Returns boolean indicating if a record can be found based on a given query
        ''' </summary>
        ''' <param name="Query">The query to be run</param>
        ''' <returns></returns>
        ''' <remarks>The assumption made here is that if you treat all non zero numbers are boolean true, then a record exists</remarks>
        Public Shared Function RecordExists(ByVal Query As String) As Boolean

            Return RecordExists(Query, New Dictionary(Of String, Object))

        End Function

        ''' <summary>
        ''' Returns boolean indicating if a record can be found based on a given query
        ''' </summary>
        ''' <param name="Query">The query to be run</param>
        ''' <param name="ParameterName">Name of the parameter to be used in the query</param>
        ''' <param name="ParameterValue">Value of the parameter to be used in the query</param>
        ''' <returns></returns>
        ''' <remarks>The assumption made here is that if you treat all non zero numbers are boolean true, then a record exists</remarks>
        Public Shared Function RecordExists(ByVal Query As String, ByVal ParameterName As String, ByVal ParameterValue As Object) As Boolean

            Return RecordExists(Query, New Dictionary(Of String, Object) From {{ParameterName, ParameterValue}})

        End Function

        ''' <summary>
        ''' Returns boolean indicating if a record can be found based on a given query
        ''' </summary>
        ''' <param name="Query">The query to be run</param>
        ''' <param name="Paramaters">A dictionary of parameters to be used in the query.  Key = Parameter Name, Value = Parameter Value</param>
        ''' <returns></returns>
        ''' <remarks>The assumption made here is that if you treat all non zero numbers are boolean true, then a record exists</remarks>
        Public Shared Function RecordExists(ByVal Query As String, ByVal Paramaters As Dictionary(Of String, Object)) As Boolean

            ' The query is inserted verbatim as an EXISTS subquery, so it must be a single SELECT
            ' that is valid there, with no trailing semicolon. Only the dictionary values are sent
            ' as parameters. No matching row gives no result, which DataPortal_Execute maps to
            ' False.
            Dim cmd As New ScalarCommand(String.Format("SELECT CAST(1 AS BIT) WHERE EXISTS ({0})", Query), Paramaters, GetType(Boolean))

            cmd = DataPortal.Execute(cmd)

            Return DirectCast(cmd.Value, Boolean)

        End Function

        ''' <summary>
        ''' Returns scaler object of type (T) based on the query results of the input query.  Only the first element of the result set will be taken.
        ''' </summary>
        ''' <typeparam name="T">Type of scalar object expected</typeparam>
        ''' <param name="Query">The query to be run</param>
        ''' <returns></returns>
        Public Shared Function Execute(Of T)(ByVal Query As String) As T

            Return Execute(Of T)(Query, New Dictionary(Of String, Object))

        End Function

        ''' <summary>
        ''' Returns scaler object of type (T) based on the query results of the input query.  Only the first element of the result set will be taken.
        ''' </summary>
        ''' <typeparam name="T">Type of scalar object expected</typeparam>
        ''' <param name="Query">The query to be run</param>
        ''' <param name="ParameterName">Name of the parameter to be used in the query</param>
        ''' <param name="ParameterValue">Value of the parameter to be used in the query</param>
        ''' <returns></returns>
        Public Shared Function Execute(Of T)(ByVal Query As String, ByVal ParameterName As String, ByVal ParameterValue As Object) As T

            Dim Paramaters As New Dictionary(Of String, Object)

            Paramaters.Add(ParameterName, ParameterValue)

            Return Execute(Of T)(Query, Paramaters)

        End Function

        ''' <summary>
        ''' Returns scaler object of type (T) based on the query results of the input query.  Only the first element of the result set will be taken.
        ''' </summary>
        ''' <typeparam name="T">Type of scalar object expected</typeparam>
        ''' <param name="Query">The query to be run</param>
        ''' <param name="Paramaters">A dictionary of parameters to be used in the query.  Key = Parameter Name, Value = Parameter Value</param>
        ''' <returns></returns>
        Public Shared Function Execute(Of T)(ByVal Query As String, ByVal Paramaters As Dictionary(Of String, Object)) As T

            Dim cmd As New ScalarCommand(Query, Paramaters, GetType(T))

            cmd = DataPortal.Execute(cmd)

            ' DirectCast needs the runtime type of Value to be exactly T. A Nothing Value gives
            ' Nothing, which is the default when T is a value type.
            Return DirectCast(cmd.Value, T)

        End Function

#Region " Execute Non Query "

        ''' <summary>
        ''' Executes query without returning results
        ''' </summary>
        ''' <param name="Query">The query to be run</param>
        Public Shared Sub ExecuteNonQuery(ByVal Query As String, IncludeApplicationKey As Boolean)

            ExecuteNonQuery(Query, New Dictionary(Of String, Object), IncludeApplicationKey)

        End Sub

        ''' <summary>
        ''' Executes query without returning results
        ''' </summary>
        ''' <param name="Query">The query to be run</param>
        ''' <param name="ParameterName">Name of the parameter to be used in the query</param>
        ''' <param name="ParameterValue">Value of the parameter to be used in the query</param>
        ''' <remarks></remarks>
        Friend Shared Sub ExecuteNonQuery(ByVal Query As String, ByVal ParameterName As String, ByVal ParameterValue As Object, IncludeApplicationKey As Boolean)

            Dim Paramaters As New Dictionary(Of String, Object)

            Paramaters.Add(ParameterName, ParameterValue)

            ExecuteNonQuery(Query, Paramaters, IncludeApplicationKey)

        End Sub

        ''' <summary>
        ''' Executes query without returning Results
        ''' </summary>
        ''' <param name="Query">The query to be run</param>
        ''' <param name="Paramaters">A dictionary of parameters to be used in the query.  Key = Parameter Name, Value = Parameter Value</param>
        ''' <remarks></remarks>
        Friend Shared Sub ExecuteNonQuery(ByVal Query As String, ByVal Paramaters As Dictionary(Of String, Object), IncludeApplicationKey As Boolean)

            If IncludeApplicationKey Then

                ' The key is added to the caller's own dictionary. Add throws ArgumentException if
                ' @ApplicationKey is already present, for example when the same dictionary is
                ' passed in twice.
                Paramaters.Add("@ApplicationKey", "APPLICATION_KEY_PLACEHOLDER")

            End If

            ' A Nothing output type makes DataPortal_Execute run Query as a stored procedure name
            ' with ExecuteNonQuery, so Query is not SQL text here.
            DataPortal.Execute(New ScalarCommand(Query, Paramaters, Nothing))

        End Sub

#End Region

        ''' <summary>
        ''' Private, so instances come only from the shared helpers. The dictionary is kept by
        ''' reference, not copied.
        ''' </summary>
        Private Sub New(ByVal Query As String, ByVal Paramaters As Dictionary(Of String, Object), ByVal OutputType As Type)

            MyBase.New()

            _Query = Query
            _Parameters = Paramaters
            _RequiredType = OutputType

        End Sub

#End Region

#Region " Data Portal "

        ''' <summary>
        ''' The TransactionScope runs the command in an ambient transaction, which is rolled back if
        ''' the command throws.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Execute()
            Dim returnValue As Object = Nothing
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = ctx.Connection.CreateCommand
                    ' RequiredType selects both paths: when set, Query is SQL text read with
                    ' ExecuteScalar; when Nothing, Query is a stored procedure run with
                    ' ExecuteNonQuery.
                    If _RequiredType IsNot Nothing Then
                        cmd.CommandType = CommandType.Text
                    Else
                        cmd.CommandType = CommandType.StoredProcedure
                    End If
                    cmd.CommandText = Query
                    For Each kvp In Parameters
                        ' AddWithValue infers each SQL type from the value. A parameter whose
                        ' value is Nothing is not sent at all, so SQL NULL needs DBNull.Value.
                        cmd.Parameters.AddWithValue(kvp.Key, kvp.Value)
                    Next
                    If _RequiredType IsNot Nothing Then
                        returnValue = cmd.ExecuteScalar
                    Else
                        cmd.ExecuteNonQuery()
                    End If
                    ' ExecuteScalar returns Nothing when no row comes back and DBNull when the
                    ' first cell is NULL. Integer, Decimal and Boolean then become 0, 0D and
                    ' False. For other types a DBNull clears RequiredType, so Value stays Nothing,
                    ' while a Nothing result still goes on to CoerceValue.
                    If returnValue Is Nothing OrElse IsDBNull(returnValue) Then
                        If RequiredType Is GetType(Integer) Then
                            returnValue = 0
                        ElseIf RequiredType Is GetType(Decimal) Then
                            returnValue = 0D
                        ElseIf RequiredType Is GetType(Boolean) Then
                            returnValue = False
                        ElseIf IsDBNull(returnValue) Then
                            _RequiredType = Nothing
                        End If
                    End If

                    ' Skipped for non-queries, where RequiredType is already Nothing.
                    If _RequiredType IsNot Nothing Then
                        _Value = Utilities.CoerceValue(RequiredType, If(returnValue Is Nothing, GetType(Object), returnValue.GetType), Nothing, returnValue)
                    End If
                End Using
            End Using
        End Sub

#End Region

    End Class

End Namespace
