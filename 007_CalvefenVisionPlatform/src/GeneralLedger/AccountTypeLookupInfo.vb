' Represents one account type as a lightweight lookup item, filled from the current row of a
' reader the caller has already positioned. AccountTypeLookupInfoList calls GetObject once per
' row, and the call reaches Child_Fetch through DataPortal.FetchChild. Child_Fetch reads four
' columns by name, so the caller's query must return AccountTypeId, Name, IsActive and
' IsProfitAndLoss.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core.Data

Namespace GeneralLedger

    <Serializable()>
    Public NotInheritable Class AccountTypeLookupInfo
        Inherits Core.CalvefenReadOnlyBase(Of AccountTypeLookupInfo)
        Implements ILookupInfo

#Region " Control Properties "

        Private _Id As Integer
        Public Overrides ReadOnly Property Id() As Integer Implements ILookupInfo.Id
            Get
                Return _Id
            End Get
        End Property

        Private _Description As String
        ''' <summary>
        ''' Serves both Description and Code of ILookupInfo, so lookups see the Name column through
        ''' either member.
        ''' </summary>
        Public ReadOnly Property Description() As String Implements ILookupInfo.Description, ILookupInfo.Code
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

        ''' <summary>
        ''' In the list query, this value comes from the base account type's IsProfitAndLoss column.
        ''' </summary>
        Private _ProfitAndLossAccount As Boolean
        Public ReadOnly Property ProfitAndLossAccount() As Boolean
            Get
                Return _ProfitAndLossAccount
            End Get
        End Property

#End Region

#Region " Factory Methods "

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Friend access keeps creation inside this assembly. The reader must already be on a row.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As AccountTypeLookupInfo

            Return DataPortal.FetchChild(Of AccountTypeLookupInfo)(dr)

        End Function

        ''' <summary>
        ''' Reads only the current row and never advances the reader.
        ''' </summary>
        Private Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)
            With dr
                _Id = .GetInteger("AccountTypeId")
                _Description = .GetString("Name")
                _Active = .GetBoolean("IsActive")
                _ProfitAndLossAccount = .GetBoolean("IsProfitAndLoss")
            End With
        End Sub

#End Region

    End Class

End Namespace
