' Describes one link between a column of an import file and a property of the target object, and
' holds whether it is selected, which file column feeds it, whether the import is update-only and
' whether the target property is nullable. ImportBase.BuildColumnMappings creates concrete
' mappings and calls InitCommonFields, which loads that state and then runs the validation rules.
' Subclasses supply the requirement flags, names and the SetValue and GetFormattedValue logic. The
' shared helpers do the type work: ConvertValue turns incoming text into a typed value, and
' FormatValue turns a typed value back into script text.
Imports System.Text.RegularExpressions
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core
Imports System.ComponentModel.DataAnnotations
Imports Calvefen.Vision.Platform.Extensions

Namespace Import

    ''' <summary>
    ''' Represents a basic mapping between a target import 
    ''' property/column and a property in the host object.
    ''' </summary>
    <Serializable()> _
    Public MustInherit Class ImportColumnMapping
        Inherits CalvefenGeneralBusinessBase(Of ImportColumnMapping)

#Region " Declarations "

        ''' <summary>
        ''' UpdateOnly and IsNullable have no setters and are written only through LoadProperty in
        ''' InitCommonFields. IsSelected and FileColumn can be changed by the user, and changing
        ''' them through SetProperty re-runs the rules attached to them.
        ''' </summary>
        Private Shared ReadOnly _UpdateOnlyProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(GetType(ImportColumnMapping), New PropertyInfo(Of Boolean)("UpdateOnly"))
        Private Shared ReadOnly _IsSelectedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(GetType(ImportColumnMapping), New PropertyInfo(Of Boolean)("IsSelected"))
        Private Shared ReadOnly _FileColumnProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(GetType(ImportColumnMapping), New PropertyInfo(Of String)("FileColumn"))
        Private Shared ReadOnly _IsNullableProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(GetType(ImportColumnMapping), New PropertyInfo(Of Boolean)("IsNullable"))

        ''' <summary>
        ''' Matches either LF or CRLF, so ConvertValue can turn "a\nb" and "a\r\nb" into the same
        ''' text joined by Environment.NewLine.
        ''' </summary>
        Private Shared newLineRegExPattern As Regex = New Regex("\r?\n")

#End Region

#Region " Properties "

        ' Override to make invisible - a psuedo ID for business object list.
        Public Overrides ReadOnly Property Id() As Integer
            Get
                ' Every mapping returns the same Id of -1, so Id cannot tell mappings apart.
                ' ImportColumnMappingList.Contains finds them by ImportColumnName instead.
                Return -1
            End Get
        End Property
        Public ReadOnly Property UpdateOnly() As Boolean
            Get
                Return GetProperty(_UpdateOnlyProperty)
            End Get
        End Property
        ''' <summary>
        ''' Chooses which requirement flag applies based on the import mode. It reads UpdateOnly, so
        ''' its result is only meaningful after InitCommonFields has loaded that value.
        ''' </summary>
        Public ReadOnly Property IsRequired() As Boolean
            Get
                If UpdateOnly Then
                    Return IsRequiredOnUpdate
                Else
                    Return IsRequiredOnNew
                End If
            End Get
        End Property

        Public MustOverride ReadOnly Property IsRequiredOnNew() As Boolean
        Public MustOverride ReadOnly Property IsRequiredOnUpdate() As Boolean
        Public MustOverride ReadOnly Property IsIgnoredOnUpdate() As Boolean
        Public MustOverride ReadOnly Property ImportColumnName() As String
        Public MustOverride ReadOnly Property TableColumn() As String 'Used for when the column name in the table doesn't match the property name
        Public MustOverride ReadOnly Property IsPrimary() As Boolean
        ''' <summary>
        ''' Returns the same text as ImportColumnName. It is the name passed to error routines
        ''' alongside messages.
        ''' </summary>
        Public ReadOnly Property ImportClassProperty() As String
            Get
                Return Me.ImportColumnName
            End Get
        End Property
        Public MustOverride ReadOnly Property CustomEditor() As String

        ''' <summary>
        ''' Returns a value indicating whether or not the current property
        ''' has been selected for importing.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property IsSelected() As Boolean
            Get
                Return ReadProperty(_IsSelectedProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IsSelectedProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the column name of data to be 
        ''' imported into the current property.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property FileColumn() As String
            Get
                Return ReadProperty(_FileColumnProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_FileColumnProperty, value)
            End Set
        End Property

        Public ReadOnly Property IsNullable() As Boolean
            Get
                Return GetProperty(_IsNullableProperty)
            End Get
        End Property

#End Region

#Region " Basic Methods "

        ''' <summary>
        ''' Override to allow creating a new instance using relevant 
        ''' concrete type.
        ''' </summary>
        ''' <remarks></remarks>
        Protected Sub New()
        End Sub

#End Region

#Region " Public Methods "

        ''' <summary>
        ''' Gets the value of the mapped property of the given object, formatted for a script.
        ''' </summary>
        Public MustOverride Function GetFormattedValue(ByVal obj As Object) As String

        ''' <summary>
        ''' Sets the mapped property of the given object from an imported value.
        ''' </summary>
        Public MustOverride Sub SetValue(Of T As CalvefenBusinessBase(Of T))(ByVal obj As T, ByVal sval As String)

        ''' <summary>
        ''' Sets the mapped property of the given object from an imported value, reporting errors through the given routine.
        ''' </summary>
        Public MustOverride Sub SetValue(Of T As CalvefenBusinessBase(Of T))(ByVal obj As T, ByVal sval As String, ByVal oval As String, ByVal ErrorRoutine As Action(Of String, String), ByVal ImportClassProperty As String)

        ''' <summary>
        ''' Convert a value into its required property type.
        ''' </summary>
        ''' <param name="propertyType"></param>
        ''' <param name="sval"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Function ConvertValue(ByVal propertyType As Type, ByVal sval As String) As Object

            ' A Nullable(Of T) target is unwrapped to T. Blank text returns Nothing before any
            ' parsing, so an empty cell for Integer? clears the value instead of raising a
            ' FormatException.
            If propertyType.IsGenericType AndAlso propertyType.GetGenericTypeDefinition Is GetType(Nullable(Of )) Then
                If String.IsNullOrWhiteSpace(sval) Then
                    Return Nothing
                End If
                propertyType = propertyType.GetGenericArguments()(0)
            End If

            ' Null text is treated as empty so ToUpper and Parse below do not hit Nothing. Empty
            ' text for a non-nullable number or date therefore ends in a FormatException.
            If sval Is Nothing Then sval = String.Empty

            ' The IsNullable used below is the flag loaded in InitCommonFields, not the property
            ' type. Blank or "(None)" becomes Nothing only when that flag is set. The original
            ' text is kept in source so the error message shows what the file contained.
            If propertyType.IsEnum Then
                Dim source = sval
                If IsNullable Then
                    Try
                        If String.IsNullOrWhiteSpace(sval) OrElse sval.Equals("(None)", StringComparison.InvariantCultureIgnoreCase) Then
                            Return Nothing
                        Else
                            ' The text is lower-cased, its spaces are removed and it is
                            ' title-cased. For example, "Not Started" becomes "Notstarted", which
                            ' the case-insensitive Enum.Parse still matches to a member named
                            ' NotStarted.
                            sval = Globalization.CultureInfo.CurrentCulture.TextInfo.ToTitleCase(sval.ToLower.Replace(" ", ""))
                            Return [Enum].Parse(propertyType, sval, True)
                        End If
                    Catch ex As System.Exception
                        Throw New FormatException(String.Format("Imported value of [{0}] is invalid! Value is not changed.", source))
                    End Try
                Else
                    Try
                        sval = Globalization.CultureInfo.CurrentCulture.TextInfo.ToTitleCase(sval.ToLower.Replace(" ", ""))
                        Return [Enum].Parse(propertyType, sval, True)
                    Catch ex As System.Exception
                        Throw New FormatException(String.Format("Imported value of [{0}] is invalid! Value is not changed.", source))
                    End Try
                End If
            ElseIf propertyType Is GetType(Boolean) Then
                ' Only 0, 1, TRUE and FALSE are accepted, in any case. "yes" throws, and the
                ' message shows the upper-cased text.
                sval = sval.ToUpper
                If sval = "0" OrElse sval = "FALSE" OrElse sval = "1" OrElse sval = "TRUE" Then
                    Return sval = "1" OrElse sval = "TRUE"
                Else
                    Throw New FormatException(String.Format("Imported value of [{0}] can not be converted to true or false! Value is not changed.", sval))
                End If
            ElseIf propertyType Is GetType(Decimal) Then
                Try
                    ' Decimal.Parse uses the current culture, so the decimal separator the file
                    ' must use depends on the culture of the running process.
                    Return Decimal.Parse(sval)
                Catch ex As System.Exception
                    Throw New FormatException(String.Format("Imported value of [{0}] can not be converted to a number! Value is not changed.", sval))
                End Try
            ElseIf propertyType Is GetType(Integer) Then
                Try
                    Return Integer.Parse(sval)
                Catch ex As System.Exception
                    Throw New FormatException(String.Format("Imported value of [{0}] can not be converted to a number! Value is not changed.", sval))
                End Try
            ElseIf propertyType Is GetType(DateTime) Then
                Try
                    ' Dates are read with the current culture's date format, so the same text can
                    ' give different dates under different cultures.
                    Return DateTime.Parse(sval, Globalization.CultureInfo.CurrentCulture.DateTimeFormat)
                Catch ex As System.Exception
                    Throw New FormatException(String.Format("Imported value of [{0}] can not be converted to a date! Value is not changed.", sval))
                End Try
            Else
                ' Any other target type receives the text itself, with its line endings
                ' normalized.
                sval = newLineRegExPattern.Replace(sval, Environment.NewLine)
                Return sval
            End If

        End Function

        ''' <summary>
        ''' Takes a given value and formats it for the datatype
        ''' </summary>
        ''' <param name="propertyType"></param>
        ''' <param name="value"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Function FormatValue(ByVal propertyType As Type, ByVal value As Object) As String
            ' A Nothing value of a nullable type becomes the unquoted literal null. Unlike the
            ' other types, it is not wrapped in quotes.
            If propertyType.IsGenericType AndAlso propertyType.GetGenericTypeDefinition Is GetType(Nullable(Of )) Then
                If value Is Nothing Then
                    Return "null"
                End If
                propertyType = propertyType.GetGenericArguments()(0)
            End If
            If propertyType.IsEnum Then
                ' Enum values are written as their integer value rather than their name.
                Return DirectCast(value, Integer).ToString
            Else
                Dim sval = value.ToString
                Select Case propertyType
                    Case GetType(String)
                        ' Strings become Unicode literals with embedded quotes doubled, so O'Brien
                        ' is written as N'O''Brien'.
                        sval = String.Format("N'{0}'", sval.Replace("'", "''"))
                    Case GetType(Date)
                        ' Dates are written as a quoted day, abbreviated month name, four-digit
                        ' year and 24-hour time.
                        sval = String.Format("'{0:dd MMM yyyy HH:mm:ss}'", DirectCast(value, Date))
                    Case GetType(Boolean)
                        ' Booleans become 1 or 0. Numbers and other types fall through with their
                        ' plain ToString text, unquoted.
                        If DirectCast(value, Boolean) Then
                            sval = "1"
                        Else
                            sval = "0"
                        End If
                End Select
                Return sval
            End If
        End Function

#End Region

#Region " Business Rules "

        ''' <summary>
        ''' Add object-specific business rules.
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()

            ' TargetRequired is tied to FileColumn and SelectedIfRequired to IsSelected. Both
            ' default to Warning, and TargetRequired can raise its severity to Error.
            ValidationRules.AddRule(Of ImportColumnMapping)(AddressOf TargetRequired(Of ImportColumnMapping, RuleArgs), _FileColumnProperty, Csla.Validation.RuleSeverity.Warning)
            ValidationRules.AddRule(Of ImportColumnMapping)(AddressOf SelectedIfRequired(Of ImportColumnMapping, RuleArgs), _IsSelectedProperty, Csla.Validation.RuleSeverity.Warning)

        End Sub

        Private Shared Function TargetRequired(Of O As {ImportColumnMapping}, R As RuleArgs)(ByVal target As O, ByVal e As R) As Boolean
            If String.IsNullOrEmpty(target.FileColumn) Then
                ' A property required on update gives an error whenever no file column is mapped,
                ' in either mode. A property required only for new records gives just a warning,
                ' and only when new records may be created.
                If target.IsRequiredOnUpdate Then
                    e.Severity = Csla.Validation.RuleSeverity.Error
                    e.Description = String.Format("Please select a column to map against the {0} property as it is a required field", target.ImportColumnName)
                    Return False
                ElseIf target.IsRequiredOnNew And Not target.UpdateOnly Then
                    e.Description = "With no mapping you will have to enter values manually"
                    e.Severity = Csla.Validation.RuleSeverity.Warning
                    Return False
                End If
            End If
            Return True
        End Function

        Private Shared Function SelectedIfRequired(Of O As {ImportColumnMapping}, R As RuleArgs)(ByVal target As O, ByVal e As R) As Boolean
            ' Uses IsRequired, so whether an unselected mapping is flagged depends on the
            ' UpdateOnly mode.
            If (target.IsRequired And Not target.IsSelected) Then
                e.Description = String.Format("Please select the {0} column for importing as it is a required field", target.ImportColumnName)
                Return False
            Else
                Return True
            End If
        End Function

#End Region

#Region " Private Methods "

        Friend Sub InitCommonFields(ByVal UpdateOnly As Boolean, ByVal FileColumns As List(Of String), ByVal IsNullable As Boolean)
            ' The order matters here. UpdateOnly must be loaded before IsRequired is read, and
            ' FileColumn before IsSelected, because the selection is derived from both.
            LoadProperty(_UpdateOnlyProperty, UpdateOnly)
            ' The first file column whose ToFieldName form equals that of ImportColumnName,
            ' ignoring case, is picked. When no column matches, FileColumn stays Nothing.
            LoadProperty(_FileColumnProperty, FileColumns.FirstOrDefault(Function(s) s.ToFieldName.Equals(Me.ImportColumnName.ToFieldName, StringComparison.CurrentCultureIgnoreCase)))
            ' A mapping starts selected when it is required or when a file column was matched. A
            ' required property with no matching column is selected but unmapped, which
            ' TargetRequired then reports.
            LoadProperty(_IsSelectedProperty, Me.IsRequired Or Not String.IsNullOrWhiteSpace(Me.FileColumn))
            LoadProperty(_IsNullableProperty, IsNullable)
            ' LoadProperty does not trigger validation, so every rule is run here once the fields
            ' are loaded.
            CheckRules()
        End Sub
#End Region

    End Class

End Namespace
