' Holds a lightweight, read-only summary of a meter, filled from a data reader that the caller has
' already positioned on a row. It serves as the item type of MeterInfoList. GetObject passes the
' reader through the child data portal to Child_Fetch, which copies the current row into plain
' fields. The reader is never advanced or closed here, so the caller owns Read and disposal. Type,
' direction and usage arrive as display strings from the MeterType, MeterDirection and MeterUsage
' columns, not as enums.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations.Service

Namespace Service

    ''' <summary>
    ''' MeterInfo Object Class
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class MeterInfo
        Inherits CalvefenReadOnlyBase(Of MeterInfo)

#Region " Properties "

        Private _Id As Integer
        ''' <summary>
        ''' Gets the Meter Id
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return _Id
            End Get
        End Property

        Private _Code As String
        ''' <summary>
        ''' Gets the Meter Code
        ''' </summary>
        Public ReadOnly Property Code() As String
            Get
                Return _Code
            End Get
        End Property

        Private _Description As String
        ''' <summary>
        ''' Gets the Meter description
        ''' </summary>
        Public ReadOnly Property Description() As String
            Get
                Return _Description
            End Get
        End Property

        Private _Active As Boolean
        ''' <summary>
        ''' Gets is a meter is Active (available for use)
        ''' </summary>
        Public ReadOnly Property Active() As Boolean
            Get
                Return _Active
            End Get
        End Property

        Private _MeterType As String
        ''' <summary>
        ''' Gets the Meter Type
        ''' </summary>
        Public ReadOnly Property MeterType() As String
            Get
                Return _MeterType
            End Get
        End Property


        Private _Direction As String
        ''' <summary>
        ''' Gets the Meter Direction
        ''' </summary>
        Public ReadOnly Property Direction() As String
            Get
                Return _Direction
            End Get
        End Property

        Private _Usage As String
        ''' <summary>
        ''' Gets the Meter Usage
        ''' </summary>
        Public ReadOnly Property Usage() As String
            Get
                Return _Usage
            End Get
        End Property

        Private _QuantityMeasure As String
        Public ReadOnly Property QuantityMeasure() As String
            Get
                Return _QuantityMeasure
            End Get
        End Property

#End Region

#Region " Constructors / Factory Methods "

        Private Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Friend, so only code in this assembly can build one. The reader is wrapped in an Object
        ''' array so that FetchChild can pass it as the single argument to Child_Fetch.
        ''' </summary>
        Friend Overloads Shared Function GetObject(ByVal dr As Core.Data.ExtendedSafeDataReader) As MeterInfo
            Return DataPortal.FetchChild(Of MeterInfo)(New Object() {dr})
        End Function

        ''' <summary>
        ''' Reads only the reader's current row. The caller must already have called Read and
        ''' returned True, or these column reads have no row to read from.
        ''' </summary>
        Private Overloads Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader)
            With edr
                _Id = .GetInteger("MeterId")
                _Code = .GetString("Code")
                _Description = .GetString("Description")
                _Active = .GetBoolean("IsActive")
                ' Text columns are read here, unlike MeterDetailInfo, which reads the numeric id
                ' columns and converts them to enums.
                _Usage = .GetString("MeterUsage")
                _MeterType = .GetString("MeterType")
                _Direction = .GetString("MeterDirection")
                _QuantityMeasure = .GetString("QuantityMeasure")
            End With
        End Sub

#End Region

    End Class

End Namespace
