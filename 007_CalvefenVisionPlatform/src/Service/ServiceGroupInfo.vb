Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Service

    ''' <summary>
    ''' A readonly implementation of an entity from the 
    ''' <see cref="CalvefenReadOnlyListBase(Of ServiceGroupInfoList,ServiceGroupInfo)" />
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class ServiceGroupInfo
        Inherits CalvefenReadOnlyBase(Of ServiceGroupInfo)

#Region " Server-Side Code "

        ''' <summary>
        ''' The unique identifier of this instance as defined in the database
        ''' </summary>
        Private _Id As Integer

        ''' <summary>
        ''' The unique code identifying this instance. This value is used as the unique lookup to retrieve
        ''' a particular instance from the database
        ''' </summary>
        Private _Code As String

        ''' <summary>
        ''' The description of this instance
        ''' </summary>
        Private _Description As String

        ''' <summary>
        ''' A flag indicating if the instance is active
        ''' </summary>
        Private _active As Boolean

#End Region

#Region " Business Properties "

        ''' <summary>
        ''' Overrides the base Id so the base type can identify an item without knowing this class.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return _Id
            End Get
        End Property

        Public ReadOnly Property Code() As String
            Get
                Return _Code
            End Get
        End Property

        Public ReadOnly Property Description() As String
            Get
                Return _Description
            End Get
        End Property


        ''' <summary>
        ''' Is the record active
        ''' </summary>
        Public ReadOnly Property Active() As Boolean
            Get
                Return _active
            End Get
        End Property


#End Region

#Region " Factory Methods "

  
        ''' <summary>
        ''' Factory Method - is a scope of one. Use <see cref="ServiceGroupInfoList"/> to return a list of items.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As ServiceGroupInfo

            ' Maps the reader's current row only and never calls Read, so the calling list must
            ' already have advanced the reader. The reader stays owned and closed by that list.
            Return DataPortal.FetchChild(Of ServiceGroupInfo)(dr)
        End Function

#End Region

#Region " Data Access, only done at the scope of the list (or top level object) "
        ''' <summary>
        ''' Creates a new readonly business object, used by the various <see cref="DataPortal" /> 
        ''' Create methods.
        ''' </summary>
        Private Sub New()
            ' require use of factory methods
        End Sub

        ''' <summary>
        ''' Loads the readonly properties into this instance
        ''' </summary>
        Private Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)
            ' Reads four of the eight columns the list selects, so the account ids are never held
            ' here. The names must match the list's SELECT, or the read fails for that column.
            With dr
                _Id = .GetInteger("ServiceGroupId")
                _Code = .GetString("Code")
                _Description = .GetString("Description")
                _active = .GetBoolean("IsActive")
            End With
        End Sub

#End Region

    End Class

End Namespace
