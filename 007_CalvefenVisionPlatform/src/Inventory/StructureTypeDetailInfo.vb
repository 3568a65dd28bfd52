' Loads one structure type by id, including its mask, and builds from that mask a regular
' expression that accepts any leading part of a code. GetObject sends integer criteria to
' DataPortal_Fetch. DataPortal_Fetch reads the first matching row into registered properties and
' builds MaskRegEx. If no row is found, the object is still returned, with default values, an
' empty MaskRegEx and IsValid False, so callers should check IsValid.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Inventory

    <Serializable()>
    Public NotInheritable Class StructureTypeDetailInfo
        Inherits CalvefenReadOnlyBase(Of StructureTypeDetailInfo)

#Region " Business Methods "

        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property
        ''' <summary>
        ''' The registered properties are read through GetProperty and set only through LoadProperty
        ''' in DataPortal_Fetch; the class has no setters.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

        Public ReadOnly Property Code() As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
        End Property
        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)

        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)

        Public ReadOnly Property Active() As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
        End Property
        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)

        Public ReadOnly Property Mask() As String
            Get
                Return GetProperty(_MaskProperty)
            End Get
        End Property
        Private Shared ReadOnly _MaskProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Mask)

        Public ReadOnly Property MaskRegEx() As String
            Get
                Return _MaskRegEx
            End Get
        End Property
        ''' <summary>
        ''' A plain field built by appending during the fetch, so it starts empty and is filled
        ''' exactly once per instance.
        ''' </summary>
        Private _MaskRegEx As String = String.Empty

        Public ReadOnly Property IsValid As Boolean
            Get
                Return _isValid
            End Get
        End Property
        ''' <summary>
        ''' Becomes True only when the fetch finds a row; it is the only sign that the id existed.
        ''' </summary>
        Private _isValid As Boolean = False

#End Region

#Region "Contructor"

        Private Sub New()
            ' prevent direct creation
        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Public, unlike the Friend factory methods on the sibling info classes, so code outside
        ''' this assembly can load a type by id.
        ''' </summary>
        Public Shared Function GetObject(Id As Integer) As StructureTypeDetailInfo
            Return DataPortal.Fetch(Of StructureTypeDetailInfo)(New SingleCriteria(Of StructureTypeDetailInfo, Integer)(Id))
        End Function

#End Region

#Region " Data Access "

        Private Shadows Sub DataPortal_Fetch(criteria As SingleCriteria(Of StructureTypeDetailInfo, Integer))

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand

                    cmd.CommandType = CommandType.Text
                    ' Uses SELECT *, so the table must supply at least StructureTypeId, Code,
                    ' Description, Mask and IsActive under those names.
                    cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @StructureTypeId", _
                                                    "[ic].[StructureType]", _
                                                    "StructureTypeId")

                    cmd.Parameters.AddWithValue("@StructureTypeId", criteria.Value)

                    Using dr = New ExtendedSafeDataReader(cmd.ExecuteReader())

                        With dr

                            ' Only the first returned row is used; when nothing matches, every
                            ' property keeps its default value.
                            If .Read Then

                                _isValid = True

                                LoadProperty(_IdProperty, .GetInteger("StructureTypeId"))
                                LoadProperty(_CodeProperty, .GetString("Code"))
                                LoadProperty(_DescriptionProperty, .GetString("Description"))
                                LoadProperty(_MaskProperty, .GetString("Mask"))
                                LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))

                                ' Joins every leading part of the mask with "|". For mask "A0#",
                                ' I=0 adds "A|", I=1 adds "A0|" and I=2 adds "A0#", giving
                                ' "A|A0|A0#". An empty mask skips the loop and leaves the field
                                ' empty.
                                For I As Integer = 0 To Mask.Length - 1
                                    If I < Mask.Length - 1 Then
                                        _MaskRegEx &= Mask.Substring(0, I + 1) & "|"
                                    Else
                                        _MaskRegEx &= Mask.Substring(0, I + 1)
                                    End If
                                Next

                                ' The order of the replacements matters. "A" goes first, while
                                ' only mask characters are present. "#" goes last, because its
                                ' "[A-Za-z0-9]" contains both "A" and "0" and would be rewritten
                                ' by the earlier replacements. "A|A0|A0#" becomes
                                ' "[A-Za-z]|[A-Za-z][0-9]|[A-Za-z][0-9][A-Za-z0-9]". Other mask
                                ' characters stay as literals, and no anchors are added.
                                _MaskRegEx = _MaskRegEx.Replace("A", "[A-Za-z]").Replace("0", "[0-9]").Replace("#", "[A-Za-z0-9]")
                            End If
                        End With

                    End Using
                End Using
            End Using

        End Sub

#End Region

    End Class

End Namespace
