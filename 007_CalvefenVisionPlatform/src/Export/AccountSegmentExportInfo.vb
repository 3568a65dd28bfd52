' Represents one read-only row of the account segment export, filled from the current row of an
' open data reader through the CSLA child data portal. The list type calls GetObject once per
' reader row. GetObject hands the reader to FetchChild, which creates the instance and runs
' Child_Fetch to copy named columns into the registered properties. Values are set only by
' LoadProperty during that fetch, which is why the public properties have no setters.
Imports Csla
Imports Csla.Serialization
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Export
<Serializable()> Public Class AccountSegmentExportInfo
    Inherits CalvefenReadOnlyBase(Of AccountSegmentExportInfo)

#Region " Properties "

    ''''' <summary>
    ''''' Gets the Id value
    ''''' </summary>
    Public Overrides ReadOnly Property Id As Integer
        Get
            Return ReadProperty(_IdProperty)
        End Get
    End Property

    ''' <summary>
    ''' The lambda registers the property under the Id member name, and both ReadProperty and
    ''' LoadProperty go through this shared field.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

    ''''' <summary>
    ''''' Gets the SegmentLevel value
    ''''' </summary>
    Public ReadOnly Property SegmentLevel As String
        Get
            Return ReadProperty(_SegmentLevelProperty)
        End Get
    End Property

    Private Shared ReadOnly _SegmentLevelProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SegmentLevel)
    ''''' <summary>
    ''''' Gets the SegmentCode value
    ''''' </summary>
    Public ReadOnly Property SegmentCode As String
        Get
            Return ReadProperty(_SegmentCodeProperty)
        End Get
    End Property

    Private Shared ReadOnly _SegmentCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SegmentCode)
    ''''' <summary>
    ''''' Gets the SegmentDescription value
    ''''' </summary>
    Public ReadOnly Property SegmentDescription As String
        Get
            Return ReadProperty(_SegmentDescriptionProperty)
        End Get
    End Property

    Private Shared ReadOnly _SegmentDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SegmentDescription)
    ''''' <summary>
    ''''' Gets the AccountType value
    ''''' </summary>
    Public ReadOnly Property AccountType As String
        Get
            Return ReadProperty(_AccountTypeProperty)
        End Get
    End Property

    Private Shared ReadOnly _AccountTypeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountType)
    ''''' <summary>
    ''''' Gets the Active value
    ''''' </summary>
    Public ReadOnly Property Active As Boolean
        Get
            Return ReadProperty(_Active)
        End Get
    End Property

    ''' <summary>
    ''' This field lacks the Property suffix the others use, but Active and Child_Fetch use it in
    ''' the same way.
    ''' </summary>
    Private Shared ReadOnly _Active As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Left empty: all state arrives through Child_Fetch after FetchChild creates the instance.
    ''' </summary>
    Public Sub New()
        ' require use of factory methods
    End Sub

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Friend, so only code in this assembly, such as the list's fetch loop, can build rows. The
    ''' reader must already be on a row, because nothing here advances it.
    ''' </summary>
    Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As AccountSegmentExportInfo

        Return DataPortal.FetchChild(Of AccountSegmentExportInfo)(edr)

    End Function

#End Region

#Region " Data Access "

    ''''' <summary>
    ''''' Loads an AccountSegmentExportInfo object from the current data reader.
    ''''' </summary>
    ''''' <param name="edr">The source data reader.</param>
    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

        With edr
            ' Some column names differ from the property names: SegmentId feeds Id and IsActive
            ' feeds Active. Renaming a source column needs a matching change in this block.
            LoadProperty(_IdProperty, .GetInteger("SegmentId"))
            LoadProperty(_SegmentLevelProperty, .GetString("SegmentLevel"))
            LoadProperty(_SegmentCodeProperty, .GetString("SegmentCode"))
            LoadProperty(_SegmentDescriptionProperty, .GetString("SegmentDescription"))
            LoadProperty(_AccountTypeProperty, .GetString("AccountType"))
            LoadProperty(_Active, .GetBoolean("IsActive"))
        End With

    End Sub

#End Region

End Class
End Namespace
