Imports Csla
Imports Csla.Data

Namespace JobCosting

    ''' <summary>
    ''' Read-only detail of one staff type. A fetch that finds no row does not throw. It leaves
    ''' IsValid False and every property at its default.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class StaffTypeDetailInfo
        Inherits Core.CalvefenReadOnlyBase(Of StaffTypeDetailInfo)

#Region " Business Methods "

#Region " Properties "

        ''' <summary>
        ''' Each property is registered once per type through its lambda, read with GetProperty and
        ''' filled only by LoadProperty inside DataPortal_Fetch, since the class exposes no setters.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' Overloads Overrides replaces the base class Id, so callers holding the base type still
        ''' get the StaffTypeId loaded from the row.
        ''' </summary>
        Public Overloads Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        Public ReadOnly Property Code() As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
        Public ReadOnly Property Active() As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
        End Property

        ''' <summary>
        ''' False unless the fetch read a row. This is the only way to tell a found record from an
        ''' empty one.
        ''' </summary>
        Private _isValid As Boolean = False
        Public ReadOnly Property IsValid() As Boolean
            Get
                Return _isValid
            End Get
        End Property

        Private Shared ReadOnly _BaseCategoryProperty As PropertyInfo(Of Core.Enumerations.BaseCostCategory) = RegisterProperty(Of Core.Enumerations.BaseCostCategory)(Function(c) c.BaseCategory)
        Public ReadOnly Property BaseCategory() As Core.Enumerations.BaseCostCategory
            Get
                Return GetProperty(_BaseCategoryProperty)
            End Get
        End Property


#End Region

#End Region

#Region " Constructors "

        ''' <summary>
        ''' The private constructor leaves the data portal as the only way to build an instance, so
        ''' every object comes through a GetObject factory.
        ''' </summary>
        Private Sub New()
            MyBase.New()

        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' The id is wrapped in a SingleCriteria of this type, which makes the data portal route
        ''' the call to the DataPortal_Fetch overload taking that criteria.
        ''' </summary>
        Public Shared Function GetObject(ByVal Id As Integer) As StaffTypeDetailInfo
            Return DataPortal.Fetch(Of StaffTypeDetailInfo)(New SingleCriteria(Of StaffTypeDetailInfo, Integer)(Id))
        End Function

        ''' <summary>
        ''' An unknown code makes the scalar query return Nothing, and GetValueOrDefault turns that
        ''' into id 0 before the fetch by id. No exception is raised, unlike
        ''' StaffType.GetObject(code).
        ''' </summary>
        Public Shared Function GetObject(code As String) As StaffTypeDetailInfo
            ' Only the code value travels as the @Code parameter. The table and column names are
            ' fixed literals formatted into the text. For example, a code with no matching row
            ' yields Nothing, then 0, and GetObject(0) returns an object with IsValid False unless
            ' a row has StaffTypeId 0.
            Return GetObject(Core.Data.ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}" & vbCrLf &
                                                    "                                                    WHERE {2} = @Code",
                                                    "StaffTypeId",
                                                    "[cm].[StaffType]",
                                                    "Code"),
                                                     "@Code", code).GetValueOrDefault(0))
        End Function


#End Region

#Region " Data Access "

        Private Overloads Sub DataPortal_Fetch(ByVal Criteria As SingleCriteria(Of StaffTypeDetailInfo, Integer))

            ' The Using block disposes the connection manager when the fetch ends, after the
            ' reader and command it encloses have been disposed.
            Using ctx As ConnectionManager(Of SqlClient.SqlConnection) = _
                  Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)

                Using command = ctx.Connection.CreateCommand
                    command.CommandType = CommandType.Text
                    ' SELECT * returns every column, and the reader picks the four it needs by
                    ' name, so extra columns in the table do not matter.
                    command.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = {2}", _
                                                        "[cm].[StaffType]", _
                                                        "StaffTypeId", _
                                                        "@StaffTypeId")

                    ' AddWithValue infers the SQL parameter type from the Integer criteria value.
                    command.Parameters.AddWithValue("@StaffTypeId", Criteria.Value)

                    ' The outer reader is wrapped and disposed by its own Using, so it closes
                    ' before the command and connection blocks unwind.
                    Using dr As New Core.Data.ExtendedSafeDataReader(command.ExecuteReader)
                        With dr
                            ' A missing row leaves the object empty with IsValid False instead of
                            ' raising DoesNotExistException.
                            If .Read Then

                                ' The flag is set before the loads. If a column read throws, the
                                ' exception leaves the fetch and no object is returned.
                                _isValid = True

                                ' Only the first row is read. Any further rows with the same
                                ' StaffTypeId would be ignored.
                                LoadProperty(_IdProperty, .GetInteger("StaffTypeId"))
                                LoadProperty(_CodeProperty, .GetString("Code"))
                                LoadProperty(_DescriptionProperty, .GetString("Description"))
                                ' The IsActive column feeds the Active property.
                                LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))

                            End If
                        End With

                    End Using

                End Using
            End Using

        End Sub

#End Region

    End Class

End Namespace
