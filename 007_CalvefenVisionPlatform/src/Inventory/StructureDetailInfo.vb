' Provides a read-only view of one row of the [ic].[Structure] table, built through the CSLA data
' portal. GetObject(Id) goes through DataPortal.Fetch to DataPortal_Fetch, which opens a platform
' connection and reads a single row by StructureId. The Friend overload goes through
' DataPortal.FetchChild to Child_Fetch, which copies the current row of a reader that another
' object has already positioned. Values live in CSLA managed fields, registered once per type and
' filled with LoadProperty, so the public getters only read them back. IsValid records whether the
' by-id query found a row.
Imports Csla

Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data


Namespace Inventory
    <Serializable()> _
    Public NotInheritable Class StructureDetailInfo
        Inherits CalvefenReadOnlyBase(Of StructureDetailInfo)

#Region "Business Properties and Methods"


#Region "Properties"
        ''' <summary>
        ''' Registration is shared by the whole type, but each instance stores its own value, which
        ''' GetProperty reads back.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _StructureTypeIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.StructureTypeId)
        Public ReadOnly Property StructureTypeId As Integer
            Get
                Return GetProperty(_StructureTypeIdProperty)
            End Get
        End Property

        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        Public ReadOnly Property Code As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Public ReadOnly Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _ExtendedDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ExtendedDescription)
        Public ReadOnly Property ExtendedDescription As String
            Get
                Return GetProperty(_ExtendedDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
        Public ReadOnly Property Active As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
        End Property
#End Region

        ''' <summary>
        ''' This is a plain field, not a managed one. Only DataPortal_Fetch sets it, so objects
        ''' loaded through Child_Fetch report False even though their values are filled.
        ''' </summary>
        Private _isValid As Boolean = False
        Public ReadOnly Property IsValid As Boolean
            Get
                Return _isValid
            End Get
        End Property

#End Region  'Business Properties and Methods

#Region "Constructors"
        ''' <summary>
        ''' The constructor is private, so instances come only from the factory methods, through the
        ''' data portal.
        ''' </summary>
        Private Sub New()
        End Sub
#End Region

#Region "Factory Methods"
        Public Shared Function GetObject(Id As Integer) As StructureDetailInfo
            ' Example: GetObject(42) with no row whose StructureId is 42 still returns an object.
            ' That object has IsValid False and an Id of 0, instead of Nothing or an error.
            Return DataPortal.Fetch(Of StructureDetailInfo)(New SingleCriteria(Of StructureDetailInfo, Integer)(Id))
        End Function

        Friend Shared Function GetObject(edr As ExtendedSafeDataReader) As StructureDetailInfo
            ' The reader must already be on a row. Nothing on this path calls Read, so the caller
            ' advances it.
            Return DataPortal.FetchChild(Of StructureDetailInfo)(edr)
        End Function

#End Region

#Region "Data Access"
        Private Overloads Sub DataPortal_Fetch(criteria As SingleCriteria(Of StructureDetailInfo, Integer))
            Using rcm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = rcm.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    ' The table and column names are fixed literals formatted into the text; only
                    ' the id travels as a bound parameter.
                    cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @StructureId", "[ic].[Structure]", "StructureId")
                    cmd.Parameters.AddWithValue("@StructureId", criteria.Value)
                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        With edr
                            ' Only the first row is read. A missing row leaves every property at
                            ' its type default.
                            If .Read Then
                                _isValid = True
                                LoadProperty(_IdProperty, .GetInteger("StructureId"))
                                LoadProperty(_CodeProperty, .GetString("Code"))
                                LoadProperty(_DescriptionProperty, .GetString("Description"))
                                LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                                LoadProperty(_StructureTypeIdProperty, .GetInteger("StructureTypeId"))
                                LoadProperty(_ExtendedDescriptionProperty, .GetString("ExtendedDescription"))
                            End If
                        End With
                    End Using
                End Using
            End Using
        End Sub
        
        ''' <summary>
        ''' This uses the same column-to-property mapping as DataPortal_Fetch, so a column added to
        ''' one must be added to the other. IsValid is not touched here.
        ''' </summary>
        Private Sub Child_Fetch(edr As ExtendedSafeDataReader)
            With edr
                LoadProperty(_IdProperty, .GetInteger("StructureId"))
                LoadProperty(_CodeProperty, .GetString("Code"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                LoadProperty(_StructureTypeIdProperty, .GetInteger("StructureTypeId"))
                LoadProperty(_ExtendedDescriptionProperty, .GetString("ExtendedDescription"))
            End With
        End Sub
#End Region

    End Class
End Namespace
