Imports Csla

Namespace JobCosting

    ''' <summary>
    ''' Staff type shaped for ILookupInfo. Active here comes from the row's IsActive column.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class StaffTypeLookupInfo
        Inherits Core.CalvefenReadOnlyBase(Of StaffTypeLookupInfo)
        Implements ILookupInfo

#Region " Business Methods "

        ''' <summary>
        ''' Plain backing fields are used instead of registered properties, and only Child_Fetch
        ''' assigns them.
        ''' </summary>
        Private _Id As Integer
        Public Overloads Overrides ReadOnly Property Id() As Integer Implements ILookupInfo.Id
            Get
                Return _Id
            End Get
        End Property

        Private _Code As String
        Public ReadOnly Property Code() As String Implements ILookupInfo.Code
            Get
                Return _Code
            End Get
        End Property

        Private _Description As String
        Public ReadOnly Property Description() As String Implements ILookupInfo.Description
            Get
                Return _Description
            End Get
        End Property

        Private _Active As Boolean
        Public ReadOnly Property Active() As Boolean
            Get
                Return _Active
            End Get
        End Property

#End Region

#Region " Constructors "

        ''' <summary>
        ''' With the constructor private, instances can only be built by the data portal through
        ''' GetObject.
        ''' </summary>
        Private Sub New()
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Friend limits the caller to code in the same assembly. FetchChild hands the reader to
        ''' Child_Fetch, so the reader must already be positioned on a row.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As Core.Data.ExtendedSafeDataReader) As StaffTypeLookupInfo

            Return DataPortal.FetchChild(Of StaffTypeLookupInfo)(dr)

        End Function

        ''' <summary>
        ''' Fills from the reader's current row only. The calling list advances the reader and adds
        ''' the result.
        ''' </summary>
        Private Overloads Sub Child_Fetch(ByVal dr As Core.Data.ExtendedSafeDataReader)

            ' Columns are read by name, with the same names that StaffTypeDetailInfo reads from
            ' the StaffType table.
            With dr
                _Id = .GetInteger("StaffTypeId")
                _Code = .GetString("Code")
                _Description = .GetString("Description")
                _Active = .GetBoolean("IsActive")

            End With

        End Sub

#End Region

    End Class

End Namespace
