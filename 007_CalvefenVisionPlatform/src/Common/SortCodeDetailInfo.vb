' Reads one sort code row from the [cm].[SortCode] table into a read-only object whose values are
' held in registered managed properties. Callers use one of the two GetObject overloads. The code
' overload first resolves the code to a SortCodeId with a scalar query, then goes through the id
' overload, which asks the data portal to run DataPortal_Fetch. That fetch fills every property
' from the first returned row and sets IsValid. A caller should check IsValid before trusting the
' other values, because an unmatched id leaves them unloaded.
Imports Csla
Imports System.Security.Permissions
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Serialization
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Attributes

Namespace Common

    <Serializable()> _
    Public NotInheritable Class SortCodeDetailInfo

        Inherits CalvefenReadOnlyBase(Of SortCodeDetailInfo)

#Region " Properties "

#Region "Declarations"

        ''' <summary>
        ''' Each registration binds a property to a PropertyInfo through the lambda. GetProperty
        ''' reads these values and LoadProperty sets them during the fetch, so a new column needs
        ''' both a registration here and a LoadProperty call in DataPortal_Fetch.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Private Shared ReadOnly _CustomerActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CustomerActive)
        Private Shared ReadOnly _SupplierActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.SupplierActive)
        Private Shared ReadOnly _JobActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.JobActive)
        Private Shared ReadOnly _ProductActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ProductActive)
        Private Shared ReadOnly _GeneralLedgerActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.GeneralLedgerActive)
        Private Shared ReadOnly _FixedAssetActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.FixedAssetActive)
        Private Shared ReadOnly _ServiceActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ServiceActive)

#End Region
        ''' <summary>
        ''' This is a plain field, not a registered property. It starts False, and only
        ''' DataPortal_Fetch sets it True, when the query returns a row.
        ''' </summary>
        Private _isValid As Boolean = False

        ''' <summary>
        ''' Overrides the base Id so the base type exposes the SortCodeId loaded from the row.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Public ReadOnly Property Code As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
        End Property

        Public ReadOnly Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        Public ReadOnly Property CustomerActive As Boolean
            Get
                Return GetProperty(_CustomerActiveProperty)
            End Get
        End Property

        Public ReadOnly Property SupplierActive As Boolean
            Get
                Return GetProperty(_SupplierActiveProperty)
            End Get
        End Property

        Public ReadOnly Property JobActive As Boolean
            Get
                Return GetProperty(_JobActiveProperty)
            End Get
        End Property

        Public ReadOnly Property ProductActive As Boolean
            Get
                Return GetProperty(_ProductActiveProperty)
            End Get
        End Property

        ''' <summary>
        ''' Filled from the AccountActive column, not from a column named GeneralLedgerActive.
        ''' </summary>
        Public ReadOnly Property GeneralLedgerActive As Boolean
            Get
                Return GetProperty(_GeneralLedgerActiveProperty)
            End Get
        End Property

        Public ReadOnly Property FixedAssetActive As Boolean
            Get
                Return GetProperty(_FixedAssetActiveProperty)
            End Get
        End Property

        Public ReadOnly Property ServiceActive As Boolean
            Get
                Return GetProperty(_ServiceActiveProperty)
            End Get
        End Property

        ''' <summary>
        ''' False when the fetch found no row, for example GetObject with a code that matched
        ''' nothing. In that case none of the other properties were loaded.
        ''' </summary>
        Public ReadOnly Property IsValid As Boolean
            Get
                Return _isValid
            End Get
        End Property

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Private, so instances come only through the data portal from GetObject.
        ''' </summary>
        Private Sub New()

        End Sub

        Public Shared Function GetObject(ByVal Id As Integer) As SortCodeDetailInfo
            ' The SingleCriteria type must match the DataPortal_Fetch parameter type, because the
            ' portal picks the fetch overload by criteria type.
            Return DataPortal.Fetch(Of SortCodeDetailInfo)(New SingleCriteria(Of SortCodeDetailInfo, Integer)(Id))
        End Function

        Public Shared Function GetObject(ByVal code As String) As SortCodeDetailInfo
            ' The table and column names are fixed text formatted into the SQL, while the code
            ' itself goes in as the @Code parameter. A code with no row yields Nothing, which
            ' GetValueOrDefault turns into 0, so the lookup then fetches id 0. If that finds no
            ' row, the returned object has IsValid False rather than being Nothing.
            Dim sortCodeId As Integer = ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @Code", "SortCodeId", "[cm].[SortCode]", "Code"), "@Code", code).GetValueOrDefault(0)
            Return GetObject(sortCodeId)
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Called by the data portal, not directly. The nested Using blocks dispose the reader,
        ''' command and connection manager in reverse order, even if the query throws.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(criteria As SingleCriteria(Of SortCodeDetailInfo, Integer))
            Using cnMgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cm = cnMgr.Connection.CreateCommand
                    cm.CommandType = CommandType.Text
                    cm.CommandText = String.Format("SELECT * 
                              FROM {0} 
                              WHERE {1} = @Id", "[cm].[SortCode]", "SortCodeId")
                    ' The id travels as a parameter; only the table and key column names are
                    ' formatted into the text.
                    cm.Parameters.AddWithValue("@Id", criteria.Value)
                    Using sdr As New ExtendedSafeDataReader(cm.ExecuteReader)
                        With sdr
                            ' Only the first row is read. When the query returns none, nothing is
                            ' loaded and _isValid keeps its False.
                            If .Read Then
                                _isValid = True
                                LoadProperty(_IdProperty, .GetInteger("SortCodeId"))
                                LoadProperty(_CodeProperty, .GetString("Code"))
                                LoadProperty(_DescriptionProperty, .GetString("Description"))
                                LoadProperty(_CustomerActiveProperty, .GetBoolean("CustomerActive"))
                                LoadProperty(_SupplierActiveProperty, .GetBoolean("SupplierActive"))
                                LoadProperty(_ProductActiveProperty, .GetBoolean("ProductActive"))
                                LoadProperty(_JobActiveProperty, .GetBoolean("JobActive"))
                                ' The AccountActive column feeds GeneralLedgerActive, so renaming
                                ' either side must keep this mapping.
                                LoadProperty(_GeneralLedgerActiveProperty, .GetBoolean("AccountActive"))
                                LoadProperty(_FixedAssetActiveProperty, .GetBoolean("FixedAssetActive"))
                                LoadProperty(_ServiceActiveProperty, .GetBoolean("ServiceActive"))
                            End If
                        End With
                    End Using
                End Using
            End Using
        End Sub

#End Region

    End Class

End Namespace
