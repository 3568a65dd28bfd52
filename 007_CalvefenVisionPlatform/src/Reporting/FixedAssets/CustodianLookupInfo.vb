' Read-only lookup item holding the id, code, description and active flag of one custodian row,
' exposed through IComboCheckedList for checked combo controls. GetObject is the only way to
' create one: it passes the reader to the CSLA data portal, which calls Child_Fetch to copy four
' columns into private fields. CustodianLookupInfoList calls GetObject once per row while the
' reader is positioned on that row.
Imports Csla
Imports Calvefen.Vision.Platform.Core

Namespace Reporting.FixedAssets

    ''' <summary>
    '''     Custodian Lookup info that encapsulates minimal Lookup info
    ''' </summary>
    <Serializable> _
    Public NotInheritable Class CustodianLookupInfo

        Inherits CalvefenReadOnlyBase(Of CustodianLookupInfo)

        Implements IComboCheckedList

#Region "Dependencies and Properties"

        ''' <summary>
        ''' Assigned only in Child_Fetch; the public properties are read-only, so the values stay as
        ''' loaded.
        ''' </summary>
        Private _Id As Integer
        Private _Description As String
        Private _Code As String
        Private _Active As Boolean

        'alwas override the base Id property
        Public Overrides ReadOnly Property Id() As Integer Implements IComboCheckedList.Id
            Get
                Return _Id
            End Get
        End Property

        Public ReadOnly Property Description() As String Implements IComboCheckedList.Description
            Get
                Return _Description
            End Get
        End Property

        Public ReadOnly Property Code() As String Implements IComboCheckedList.Code
            Get
                Return _Code
            End Get
        End Property

        Public ReadOnly Property Active() As Boolean Implements IComboCheckedList.Active
            Get
                Return _Active
            End Get
        End Property

#End Region

#Region "Factory Methods and Data Access"

        ''' <summary>
        ''' Private so that instances come only from GetObject; the data portal creates them by
        ''' reflection.
        ''' </summary>
        Private Sub New()
            ' Require use of factory methods.
        End Sub

        Friend Shared Function GetObject(dr As Core.Data.ExtendedSafeDataReader) As CustodianLookupInfo
            ' FetchChild constructs the item and passes dr on to Child_Fetch, which reads the
            ' reader's current row.
            Return DataPortal.FetchChild(Of CustodianLookupInfo)(dr)
        End Function

        Private Sub Child_Fetch(edr As Core.Data.ExtendedSafeDataReader)
            With edr
                ' Column names must match the SELECT list in CustodianLookupInfoList; the
                ' CustodianId column becomes Id.
                _Id = .GetInteger("CustodianId")
                _Code = .GetString("Code")
                _Description = .GetString("Description")
                _Active = .GetBoolean("IsActive")
            End With
        End Sub

#End Region

    End Class

End Namespace
