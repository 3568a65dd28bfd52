Imports System.Data.SqlClient
Imports System.Globalization
Imports Csla.Data
Imports System.Text
Imports Csla
Imports Calvefen.Vision.Platform.Extensions

Namespace Core.Data

    ''' <summary>
    ''' Provides a managed wrapper around an active 
    ''' <see cref="IDataReader" /> object
    ''' </summary>
    ''' <remarks></remarks>
    Public Class ExtendedSafeDataReader
        Inherits SafeDataReader

        ''' <summary>
        ''' Every getter below reads the current row through GetValue, so Read must have returned
        ''' True before any of them is called.
        ''' </summary>
        Sub New(ByVal DataReader As IDataReader)

            MyBase.New(DataReader)

        End Sub

        ''' <summary>
        ''' Returns int column value for the nominated field name if it is not null, 
        ''' otherwise supplied default value will be returned.
        ''' </summary>
        ''' <param name="Name">Column name to retrieve the int32 value for</param>
        ''' <param name="defaultValue">The value to be returned if the column value is null</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetIntegerOrDefault(ByVal Name As String, ByVal defaultValue As Integer) As Integer

            ' The DBNull test comes first because Convert.ToInt32 throws InvalidCastException on
            ' DBNull. Convert rules apply otherwise: decimal 2.5 rounds to 2 and 3.5 to 4, text
            ' parses in the current culture, and values outside Int32 throw OverflowException.
            If IsDBNull(Name) Then Return defaultValue

            Return Convert.ToInt32(GetValue(Name))

        End Function

        ''' <summary>
        ''' Gets int column value for the given name.
        ''' </summary>
        ''' <param name="Name">Column name to retrieve the int32 value for</param>
        ''' <remarks></remarks>
        Public Overridable Function GetInteger(ByVal Name As String) As Integer


            ' No null check here; the rounding, culture and overflow rules of GetIntegerOrDefault
            ' apply.
            Return Convert.ToInt32(GetValue(Name))


        End Function

        ''' <summary>
        ''' Gets int column value for the given index.
        ''' </summary>
        ''' <param name="Index">
        ''' Index of the field to find.
        ''' </param>
        ''' <returns>
        ''' The value of the specified field.
        ''' </returns>
        ''' <exception cref="IndexOutOfRangeException">
        ''' Thrown if an invalid index is specified.
        ''' </exception>
        Public Overridable Function GetInteger(ByVal Index As Integer) As Integer
            Return Convert.ToInt32(GetValue(Index))
        End Function


        ''' <summary>
        ''' Returns DateTime column value for the nominated field name if it is not null, otherwise null will be returned.
        ''' </summary>
        ''' <param name="Name">Column name to retrieve the DateTime value for</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overridable Function GetNullableDateTime(ByVal Name As String) As Nullable(Of Date)

            ' Relies on the implicit conversion from Object to Nullable(Of Date), where a Nothing
            ' from GetValue becomes Nothing. The nullable integer and decimal getters below work
            ' the same way.
            Return GetValue(Name)

        End Function

        ''' <summary>
        ''' Returns DateTime column value for the nominated field name if it is not null, otherwise null will be returned.
        ''' </summary>
        ''' <param name="Index">
        ''' Index of the field to find. For better performance it is suggested you use ordinal where possible.
        ''' </param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overridable Function GetNullableDateTime(ByVal Index As Integer) As Nullable(Of Date)

            Return GetValue(Index)

        End Function

        ''' <summary>
        ''' Returns Integer column value for the nominated field name if it is not null, otherwise null will be returned.
        ''' </summary>
        ''' <param name="Name">Column name to retrieve the nullable integer value for</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overridable Function GetNullableInteger(ByVal Name As String) As Nullable(Of Integer)

            Return GetValue(Name)

        End Function

        ''' <summary>
        ''' Returns Integer column value for the nominated field name if it is not null, otherwise null will be returned.
        ''' </summary>
        ''' <param name="Index">
        ''' Index of the field to find. For better performance it is suggested you use ordinal where possible.
        ''' </param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overridable Function GetNullableInteger(ByVal Index As Integer) As Nullable(Of Integer)

            Return GetValue(Index)

        End Function


        ''' <summary>
        ''' Returns Decimal column value for the nominated field name if it is not null, 
        ''' otherwise Nothing will be returned.
        ''' </summary>
        ''' <param name="Name">Column name to retrieve the decimal value for</param>
        ''' <remarks></remarks>
        Public Overridable Function GetNullableDecimal(ByVal Name As String) As Nullable(Of Decimal)

            Return GetValue(Name)

        End Function

        ''' <summary>
        ''' Returns nullable Decimal column value for the nominated Index.
        ''' </summary>
        ''' <param name="Index">
        ''' Index of the field to find. For better performance it is suggested you use ordinal where possible.
        ''' </param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overridable Function GetNullableDecimal(ByVal Index As Integer) As Nullable(Of Decimal)

            Return GetValue(Index)

        End Function


        ''' <summary>
        ''' Returns enum <c>T</c> column value for the nominated field name if it is NOT Nothing (DBNull),
        ''' otherwise Nothing will be returned.
        ''' </summary>
        ''' <param name="Name">Column name to retrieve the type <c>T</c> value for</param>
        ''' <returns></returns>
        ''' <typeparam name="T">Type of the enum (Must be a struct type)</typeparam>
        ''' <remarks></remarks>
        Public Overridable Function GetNullableEnum(Of T As Structure)(ByVal Name As String) As Nullable(Of T)

            ' Checked first because GetEnum calls ToString on the raw value and Enum.Parse rejects
            ' empty text, so a null column would otherwise throw instead of giving Nothing.
            If IsDBNull(Name) Then Return Nothing

            Return GetEnum(Of T)(Name)

        End Function

        ''' <summary>
        ''' Returns enum <c>T</c> column value for the nominated field index if it is NOT Nothing (DBNull),
        ''' otherwise Nothing will be returned.
        ''' </summary>
        ''' <param name="Index">
        ''' Index of the field to find. For better performance it is suggested you use ordinal where possible.
        ''' </param>
        ''' <returns></returns>
        ''' <typeparam name="T">Type of the enum (Must be a struct type)</typeparam>
        ''' <remarks></remarks>
        Public Overridable Function GetNullableEnum(Of T As Structure)(ByVal Index As Integer) As Nullable(Of T)

            If IsDBNull(Index) Then Return Nothing

            Return GetEnum(Of T)(Index)

        End Function

        ''' <summary>
        ''' Returns TimeSpan column value for the nominated field name if it is NOT Nothing (DBNull),
        ''' otherwise Nothing will be returned.
        ''' </summary>
        ''' <param name="Name">Column name to retrieve the TimeSpan value for</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overridable Function GetNullableTimeSpan(ByVal Name As String) As Nullable(Of System.TimeSpan)

            If IsDBNull(Name) Then Return Nothing

            Return GetValue(Name)

        End Function

        ''' <summary>
        ''' Returns TimeSpan column value for the nominated field index if it is NOT Nothing (DBNull),
        ''' otherwise Nothing will be returned.
        ''' </summary>
        ''' <param name="Index">
        ''' Index of the field to find. For better performance it is suggested you use ordinal where possible.
        ''' </param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overridable Function GetNullableTimeSpan(ByVal Index As Integer) As Nullable(Of System.TimeSpan)

            If IsDBNull(Index) Then Return Nothing

            Return GetValue(Index)

        End Function

        ''' <summary>
        ''' Returns enum <c>T</c> column value for the nominated field name.
        ''' </summary>
        ''' <param name="Name">Column name to retrieve the type <c>T</c> value for</param>
        ''' <returns></returns>
        ''' <typeparam name="T">Type of the enum (Must be a struct type)</typeparam>
        ''' <remarks></remarks>
        Public Overridable Function GetEnum(Of T)(ByVal Name As String) As T

            ' Enum.Parse takes a member name or the number as text, matched case-sensitively here.
            ' A numeric value need not be a defined member: a stored 7 returns (T)7 even if T has
            ' no member with that value. T has no constraint, so a non-enum T throws
            ' ArgumentException at runtime.
            Return DirectCast([Enum].Parse(GetType(T), GetValue(Name).ToString), T)

        End Function

        ''' <summary>
        ''' Returns enum <c>T</c> column value for the nominated field index.
        ''' </summary>
        ''' <param name="Index">Index of the field to retrieve the type <c>T</c> value for</param>
        ''' <returns></returns>
        ''' <typeparam name="T">Type of the enum (Must be a struct type)</typeparam>
        ''' <remarks></remarks>
        Public Overridable Function GetEnum(Of T)(ByVal Index As Integer) As T

            Return DirectCast([Enum].Parse(GetType(T), GetValue(Index).ToString), T)

        End Function

        ''' <summary>
        ''' Gets decimal column value for the given index
        ''' </summary>
        ''' <param name="Index">
        ''' Index of the field to find. For better performance it is suggested you use ordinal where possible.
        ''' </param>
        ''' <remarks>We made decimal lookups safe. If the value wasn't decimal formatted it was throwing an exception
        ''' </remarks>
        Public Overrides Function GetDecimal(ByVal Index As Integer) As Decimal
            ' Convert.ToDecimal accepts any convertible value, including integers, doubles and
            ' text in the current culture, so the column need not be decimal typed. DBNull still
            ' throws InvalidCastException.
            Return Convert.ToDecimal(GetValue(Index))
        End Function

        ''' <summary>
        ''' Attempts to parse the value into a Decimal
        ''' </summary>
        ''' <returns>Returns the default value of 0 if a successful parse was not able to be performed</returns>
        ''' <remarks></remarks>
        Public Function ParseDecimal(ByVal Name As String) As Decimal

            ' The function name is the result variable. TryParse also writes 0 on failure, so an
            ' empty column or text that does not parse yields 0.
            ParseDecimal = 0

            ' Parsing uses the current culture, so the same text can give a different value, or
            ' fail, under a different number format.
            Decimal.TryParse(Convert.ToString(GetValue(Name)), ParseDecimal)

        End Function

        ''' <summary>
        ''' Creates a wrapper around Decimal.TryParse which attempts to convert the  
        ''' data held within the field <paramref name="Name" /> to its decimal equivalent.
        ''' </summary>
        ''' <param name="Name">The name of the datacolumn to try and parse</param>
        ''' <returns>True if a successful parse was able to be made, others false</returns>
        ''' <remarks></remarks>
        Public Function TryParseDecimal(ByVal Name As String, ByRef outputValue As Decimal) As Boolean

            Return Decimal.TryParse(Convert.ToString(GetValue(Name)), outputValue)


        End Function

        ''' <summary>
        ''' Attempts to parse the value into a Integer
        ''' </summary>
        ''' <returns>Returns the default value of 0 if a successful parse was not able to be performed</returns>
        ''' <remarks></remarks>
        Public Function ParseInteger(ByVal Name As String) As Integer

            ParseInteger = 0

            ' Integer.TryParse rejects decimals and group separators: '12.0' and '1,000' both fail
            ' and give 0.
            Integer.TryParse(Convert.ToString(GetValue(Name)), ParseInteger)

        End Function

        ''' <summary>
        ''' Creates a wrapper around Integer.TryParse which attempts to convert the  
        ''' data held within the field <paramref name="Name" /> to its integer equivalent.
        ''' </summary>
        ''' <param name="Name">The name of the datacolumn to try and parse</param>
        ''' <returns>True if a successful parse was able to be made, others false</returns>
        ''' <remarks></remarks>
        Public Function TryParseInteger(ByVal Name As String, ByRef outputValue As Integer) As Boolean

            Return Integer.TryParse(Convert.ToString(GetValue(Name)), outputValue)

        End Function

        ''' <summary>
        ''' Attempts to parse the value into a date
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function ParseDate(ByVal Name As String) As Date

            ParseDate = Nothing

            ' The value goes through text. A Date column is formatted with the current culture's
            ' general pattern and parsed back with that culture, so fractional seconds are lost,
            ' e.g. 10:15:30.750 comes back as 10:15:30. On failure the result is the default Date.
            Date.TryParse(Convert.ToString(GetValue(Name), CultureInfo.CurrentCulture.DateTimeFormat), ParseDate)

        End Function

        ''' <summary>
        ''' Creates a wrapper around Boolean.TryParse which attempts to convert the  
        ''' data held within the field <paramref name="Name" /> to its boolean equivalent.
        ''' </summary>
        ''' <param name="Name">The name of the datacolumn to try and parse</param>
        ''' <returns>True if a successful parse was able to be made, others false</returns>
        ''' <remarks></remarks>
        Public Function TryParseBoolean(ByVal Name As String, ByRef outputValue As Boolean) As Boolean

            ' Boolean.TryParse accepts only 'True' or 'False' in any case, with surrounding
            ' whitespace; '1' and '0' fail here, unlike ParseBoolean.
            Return Boolean.TryParse(Convert.ToString(GetValue(Name)), outputValue)

        End Function

        ''' <summary>
        ''' Same text round trip and culture rules as ParseDate.
        ''' </summary>
        Public Function TryParseDate(ByVal Name As String, ByRef outputValue As Date) As Boolean

            Return Date.TryParse(Convert.ToString(GetValue(Name), CultureInfo.CurrentCulture.DateTimeFormat), outputValue)

        End Function

        Public Function TryParseNullableDate(ByVal Name As String, ByRef outputValue As Nullable(Of Date)) As Boolean

            ' A blank or whitespace value counts as success, but outputValue is not assigned, so
            ' the caller's variable keeps whatever it held before the call.
            If String.IsNullOrWhiteSpace(ParseString(Name)) Then

                Return True

            End If

            Dim myDate As Date

            If Date.TryParse(Convert.ToString(GetValue(Name), CultureInfo.CurrentCulture.DateTimeFormat), myDate) Then

                outputValue = myDate

                Return True

            Else

                outputValue = Nothing

                Return False

            End If

        End Function

        Public Function ParseBoolean(ByVal Name As String) As Boolean

            Dim outputString As String = Convert.ToString(Me.GetValue(Name))

            ' Accepts 'true' or 'false' in any case and '1' or '0'. Anything else throws,
            ' including an empty value or ' 1' with a leading space.
            If outputString?.ToUpper = "TRUE" OrElse outputString = "1" Then Return True

            If outputString?.ToUpper = "FALSE" OrElse outputString = "0" Then Return False

            Throw New System.Exception(String.Format("{0} : {1} is not a Boolean Value", Name, outputString))

        End Function

        Public Function ParseString(ByVal Name As String) As String

            ' Convert.ToString gives an empty string for both Nothing and DBNull, so callers test
            ' for blanks with IsNullOrWhiteSpace rather than against Nothing.
            Return Convert.ToString(Me.GetValue(Name))

        End Function

        Public Function HasField(ByVal Name As String) As Boolean

            ' Linear scan with a case-insensitive, culture-invariant match; a reader with no
            ' columns returns False. Use it before the getters when a column is optional, since
            ' they fail on an unknown name.
            For outerIndex = 0 To Me.FieldCount - 1

                If Me.GetName(outerIndex).Equals(Name, StringComparison.InvariantCultureIgnoreCase) Then Return True

            Next

            Return False

        End Function

#Region " Safe Values "

        ''' <summary>
        ''' Utility function to parse a <see cref="String"/> to a <see cref="Integer"/>.  Will return null if not found, can not be converted or value is required.
        ''' </summary>
        ''' <param name="sourceColumnName">The name of the <see cref="Data.DataColumn"/> to parse</param>
        ''' <param name="errorsText">The <see cref="StringBuilder"/> to append any error messages to</param>
        ''' <param name="valueRequired">Flag if the source field and destination is required and validation check will be performed</param>
        ''' <param name="destinationObject">If specified will attempt to check if the write is permitted within the object</param>
        ''' <param name="destinationPropertyName">If specified will attempt to check if the Write is permitted using this name</param>
        ''' <remarks></remarks>
        Friend Function ParseInteger(ByVal sourceColumnName As String, ByVal errorsText As Text.StringBuilder, ByVal lookupDictionary As Dictionary(Of String, Integer), ByRef StringValue As String,
                                     Optional ByVal valueRequired As Boolean = True, Optional ByVal destinationObject As Csla.Core.BusinessBase = Nothing,
                                     Optional ByVal destinationPropertyName As String = "", Optional customArgumentExceptionMsg As String = "") As Integer?

            ' These Friend parsers add messages to errorsText instead of throwing and return
            ' Nothing for a value that is missing, invalid or not writable, so one pass over a row
            ' can collect every problem.
            Try

                ' Cleared before the read so the ByRef StringValue is defined even when the read
                ' throws.
                StringValue = ""

                StringValue = Me.ParseString(sourceColumnName)

                Dim returnID As Integer

                ' Keys are matched against the upper-cased text, so the dictionary needs
                ' upper-case keys unless it uses a case-insensitive comparer. A match returns its
                ' ID at once.
                If Not lookupDictionary.TryGetValue(StringValue.ToUpper, returnID) Then

                    ' The write check falls back to the column name when no destination property
                    ' name is given; every parser below uses the same rule.
                    If destinationObject IsNot Nothing AndAlso
                        Not destinationObject.CanWriteProperty(If(String.IsNullOrWhiteSpace(destinationPropertyName), sourceColumnName, destinationPropertyName)) Then

                        errorsText.AppendLine(String.Format("{0} is read only.  Can not set value of '{1}'", sourceColumnName.ToFriendlyName, StringValue))

                    End If

                    ' When the lookup fails and valueRequired is False, ' ' (one whitespace
                    ' character) returns 0, while '' or '  ' return Nothing with no message.
                    ' Non-blank text, or any text when the value is required, adds a not-found
                    ' message and returns Nothing.
                    If valueRequired OrElse Not String.IsNullOrWhiteSpace(StringValue) Then

                        errorsText.AppendLine(String.Format("{0} '{1}' not found.{2}", sourceColumnName.ToFriendlyName, StringValue, IIf(valueRequired, String.Format(" A valid {0} is required", sourceColumnName.ToFriendlyName), String.Empty)))

                    ElseIf Not valueRequired AndAlso StringValue.Length = 1 AndAlso String.IsNullOrWhiteSpace(StringValue) Then

                        Return 0

                    End If

                    Return Nothing

                End If

                Return returnID

            Catch argumentException As ArgumentException

                ' Reported only for required values, so an optional column absent from the source
                ' is skipped without a message. Any ArgumentException raised in the Try is handled
                ' this way.
                If valueRequired Then errorsText.AppendLine(String.Format("'{0}' column not found {1}", sourceColumnName, customArgumentExceptionMsg))

                Return Nothing

            Catch ex As System.Exception

                ' Any other failure is reported with its message, and the value becomes Nothing.
                errorsText.AppendLine(String.Format("Error with {0}: [{1}]", sourceColumnName.ToFriendlyName, ex.Message))

                Return Nothing

            End Try

        End Function

        ''' <summary>
        ''' Utility function to parse a <see cref="String"/> to a <see cref="Integer"/>.  Will return null if not found, can not be converted or value is required.
        ''' </summary>
        ''' <param name="sourceColumnName">The name of the <see cref="Data.DataColumn"/> to parse</param>
        ''' <param name="errorsText">The <see cref="StringBuilder"/> to append any error messages to</param>
        ''' <param name="valueRequired">Flag if the source field and destination is required and validation check will be performed</param>
        ''' <param name="destinationObject">If specified will attempt to check if the write is permitted within the object</param>
        ''' <param name="destinationPropertyName">If specified will attempt to check if the Write is permitted using this name</param>
        ''' <remarks></remarks>
        Friend Function ParseInteger(ByVal sourceColumnName As String, ByVal errorsText As Text.StringBuilder, Optional ByVal valueRequired As Boolean = True, Optional ByVal destinationObject As Csla.Core.BusinessBase = Nothing, Optional ByVal destinationPropertyName As String = "", Optional customArgumentExceptionMsg As String = "") As Integer?

            Dim outputValue As Integer

            Try

                ' A blank optional value fails the parse but adds no message and yields Nothing. A
                ' parsed value is returned only when there is no destinationObject or it allows
                ' the write.
                If Not Me.TryParseInteger(sourceColumnName, outputValue) Then

                    If valueRequired OrElse Not String.IsNullOrWhiteSpace(Me.GetString(sourceColumnName)) Then

                        errorsText.AppendLine(String.Format("{0} '{1}' could not be converted to a Integer ", sourceColumnName.ToFriendlyName, Me.ParseString(sourceColumnName)))

                    End If

                ElseIf destinationObject IsNot Nothing Then

                    If destinationObject.CanWriteProperty(If(String.IsNullOrWhiteSpace(destinationPropertyName), sourceColumnName, destinationPropertyName)) Then

                        Return outputValue

                    Else

                        errorsText.AppendLine(String.Format("{0} is read only.  Can not set value of '{1}'", sourceColumnName.ToFriendlyName, Me.ParseString(sourceColumnName)))

                    End If

                Else

                    Return outputValue

                End If

            Catch argumentException As ArgumentException

                If valueRequired Then errorsText.AppendLine(String.Format("'{0}' column not found {1}", sourceColumnName, customArgumentExceptionMsg))

            Catch ex As System.Exception

                errorsText.AppendLine(String.Format("Error with {0}: [{1}]", sourceColumnName.ToFriendlyName, ex.Message))

            End Try

            Return Nothing

        End Function

        Friend Function ParseString(ByVal sourceColumnName As String, ByVal errorsText As Text.StringBuilder, Optional ByVal valueRequired As Boolean = True, Optional ByVal destinationObject As Csla.Core.BusinessBase = Nothing, Optional ByVal destinationPropertyName As String = "", Optional customArgumentExceptionMsg As String = "") As String

            Dim outputValue As String

            Try

                outputValue = Me.GetString(sourceColumnName)

                ' IsNullOrEmpty rather than IsNullOrWhiteSpace, so a required value of ' ' passes
                ' and is returned as it is. An empty optional value returns Nothing without a
                ' message.
                If valueRequired AndAlso String.IsNullOrEmpty(outputValue) Then

                    errorsText.AppendLine(String.Format("'{0}' is required and no value has been provided", sourceColumnName))

                ElseIf destinationObject IsNot Nothing Then

                    If destinationObject.CanWriteProperty(If(String.IsNullOrWhiteSpace(destinationPropertyName), sourceColumnName, destinationPropertyName)) Then

                        If Not String.IsNullOrEmpty(outputValue) Then

                            Return outputValue

                        End If

                    Else

                        errorsText.AppendLine(String.Format("{0} is read only.  Can not set value of '{1}'", sourceColumnName.ToFriendlyName, Me.ParseString(sourceColumnName)))

                    End If

                ElseIf Not String.IsNullOrEmpty(outputValue) Then

                    Return outputValue

                End If

            Catch argumentException As ArgumentException

                If valueRequired Then errorsText.AppendLine(String.Format("'{0}' column not found {1}", sourceColumnName, customArgumentExceptionMsg))

            Catch ex As System.Exception

                errorsText.AppendLine(String.Format("Error with {0}: [{1}]", sourceColumnName.ToFriendlyName, ex.Message))

            End Try

            Return Nothing

        End Function

        Friend Function ParseDecimal(ByVal sourceColumnName As String, ByVal errorsText As Text.StringBuilder, Optional ByVal valueRequired As Boolean = True, Optional ByVal destinationObject As Csla.Core.BusinessBase = Nothing, Optional ByVal destinationPropertyName As String = "", Optional customArgumentExceptionMsg As String = "") As Decimal?

            Dim outputValue As Decimal

            Try

                If Not Me.TryParseDecimal(sourceColumnName, outputValue) Then

                    ' Same shape as the integer parser; the text is parsed in the current culture
                    ' through TryParseDecimal.
                    If valueRequired OrElse Not String.IsNullOrWhiteSpace(Me.ParseString(sourceColumnName)) Then

                        errorsText.AppendLine(String.Format("{0} '{1}' could not be converted to a Decimal ", sourceColumnName.ToFriendlyName, Me.ParseString(sourceColumnName)))

                    End If

                ElseIf destinationObject IsNot Nothing Then

                    If destinationObject.CanWriteProperty(If(String.IsNullOrWhiteSpace(destinationPropertyName), sourceColumnName, destinationPropertyName)) Then

                        Return outputValue

                    Else

                        errorsText.AppendLine(String.Format("{0} is read only.  Can not set value of '{1}'", sourceColumnName.ToFriendlyName, Me.ParseString(sourceColumnName)))

                    End If

                Else

                    Return outputValue

                End If

            Catch argumentException As ArgumentException

                If valueRequired Then errorsText.AppendLine(String.Format("'{0}' column not found {1}", sourceColumnName, customArgumentExceptionMsg))

            Catch ex As System.Exception

                errorsText.AppendLine(String.Format("Error with {0}: [{1}]", sourceColumnName.ToFriendlyName, ex.Message))

            End Try

            Return Nothing

        End Function

        Friend Function ParseDate(ByVal sourceColumnName As String, ByVal errorsText As Text.StringBuilder, Optional ByVal valueRequired As Boolean = True, Optional ByVal destinationObject As Csla.Core.BusinessBase = Nothing, Optional ByVal destinationPropertyName As String = "", Optional customArgumentExceptionMsg As String = "") As Date?

            Dim outputValue As Date

            Try

                ' Date text is read through TryParseDate in the current culture, so the order of
                ' day and month follows the machine's culture.
                If Not Me.TryParseDate(sourceColumnName, outputValue) Then

                    If valueRequired OrElse Not String.IsNullOrWhiteSpace(Me.ParseString(sourceColumnName)) Then

                        errorsText.AppendLine(String.Format("{0} '{1}' could not be converted to a Date ", sourceColumnName.ToFriendlyName, Me.ParseString(sourceColumnName)))

                    End If

                ElseIf destinationObject IsNot Nothing Then

                    If destinationObject.CanWriteProperty(If(String.IsNullOrWhiteSpace(destinationPropertyName), sourceColumnName, destinationPropertyName)) Then

                        Return outputValue

                    Else

                        errorsText.AppendLine(String.Format("{0} is read only.  Can not set value of '{1}'", sourceColumnName.ToFriendlyName, Me.ParseString(sourceColumnName)))

                    End If

                Else

                    Return outputValue

                End If

            Catch argumentException As ArgumentException

                If valueRequired Then errorsText.AppendLine(String.Format("'{0}' column not found {1}", sourceColumnName, customArgumentExceptionMsg))

            Catch ex As System.Exception

                errorsText.AppendLine(String.Format("Error with {0}: [{1}]", sourceColumnName.ToFriendlyName, ex.Message))

            End Try

            Return Nothing

        End Function

        Friend Function ParseBoolean(ByVal sourceColumnName As String, ByVal errorsText As Text.StringBuilder, Optional ByVal valueRequired As Boolean = True, Optional ByVal destinationObject As Csla.Core.BusinessBase = Nothing, Optional ByVal destinationPropertyName As String = "", Optional customArgumentExceptionMsg As String = "") As Boolean?

            Dim outputValue As Boolean

            Try

                If Not Me.TryParseBoolean(sourceColumnName, outputValue) Then

                    ' The blank, optional case returns Nothing before the write check, so a
                    ' read-only destination gets no message for an empty cell. '1' and '0' are
                    ' reported as not convertible because TryParseBoolean rejects them.
                    If String.IsNullOrWhiteSpace(Me.ParseString(sourceColumnName)) AndAlso Not valueRequired Then

                        Return Nothing

                    Else

                        errorsText.AppendLine(String.Format("{0} '{1}' could not be converted to a Boolean ", sourceColumnName.ToFriendlyName, Me.ParseString(sourceColumnName)))

                    End If

                ElseIf destinationObject IsNot Nothing Then

                    If destinationObject.CanWriteProperty(If(String.IsNullOrWhiteSpace(destinationPropertyName), sourceColumnName, destinationPropertyName)) Then

                        Return outputValue

                    Else

                        errorsText.AppendLine(String.Format("{0} is read only.  Can not set value of '{1}'", sourceColumnName.ToFriendlyName, Me.ParseString(sourceColumnName)))

                    End If

                Else

                    Return outputValue

                End If

            Catch argumentException As ArgumentException

                If valueRequired Then errorsText.AppendLine(String.Format("'{0}' column not found {1}", sourceColumnName, customArgumentExceptionMsg))

            Catch ex As System.Exception

                errorsText.AppendLine(String.Format("Error with {0}: [{1}]", sourceColumnName.ToFriendlyName, ex.Message))

            End Try

            Return Nothing

        End Function

        Friend Function ParseEnum(Of T)(ByVal sourceColumnName As String, ByVal errorsText As Text.StringBuilder, ByRef StringValue As String, Optional ByVal valueRequired As Boolean = True, Optional ByVal destinationObject As Csla.Core.BusinessBase = Nothing, Optional ByVal destinationPropertyName As String = "", Optional customArgumentExceptionMsg As String = "") As T

            Dim outputValue As T

            Try

                StringValue = ""

                ' StringValue holds the ToFieldName form of the text. That form, not the raw cell,
                ' is what gets parsed and shown in messages.
                StringValue = Me.ParseString(sourceColumnName).ToFieldName

                ' A blank optional value skips the rest and returns Nothing.
                If valueRequired OrElse Not String.IsNullOrWhiteSpace(StringValue) Then

                    Dim enumType As Type = Nullable.GetUnderlyingType(GetType(T))

                    ' T must be Nullable(Of SomeEnum). A plain enum or a non-enum T raises
                    ' InvalidCastException, which is not an ArgumentException, so it reaches the
                    ' general handler as an 'Error with' message.
                    If enumType Is Nothing OrElse Not enumType.IsEnum Then

                        Throw New InvalidCastException("Non nullable enumeration type passed to function")

                    Else

                        Try

                            ' Parsing ignores case and accepts numeric text even when the enum
                            ' does not define that number. A failed parse adds a message but
                            ' carries on with outputValue still Nothing, so the write check below
                            ' can add a second message.
                            outputValue = DirectCast([Enum].Parse(enumType, StringValue, True), T)

                        Catch ex As System.Exception

                            errorsText.AppendLine(String.Format("{0} '{1}' could not be converted to a {2} ", sourceColumnName.ToFriendlyName, StringValue, enumType.Name))

                        End Try


                        If destinationObject IsNot Nothing Then

                            If destinationObject.CanWriteProperty(If(String.IsNullOrWhiteSpace(destinationPropertyName), sourceColumnName, destinationPropertyName)) Then

                                Return outputValue

                            Else

                                errorsText.AppendLine(String.Format("{0} is read only.  Can not set value of '{1}'", sourceColumnName.ToFriendlyName, StringValue))

                            End If

                        Else

                            Return outputValue

                        End If

                    End If

                End If

            Catch argumentException As ArgumentException

                If valueRequired Then errorsText.AppendLine(String.Format("'{0}' column not found {1}", sourceColumnName, customArgumentExceptionMsg))

            Catch ex As System.Exception

                errorsText.AppendLine(String.Format("Error with {0}: [{1}]", sourceColumnName.ToFriendlyName, ex.Message))

            End Try

            Return Nothing

        End Function

#End Region


    End Class

End Namespace
