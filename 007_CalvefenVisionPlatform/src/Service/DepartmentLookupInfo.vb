' Holds one read-only department row shaped for lookup and combo-list interfaces, filled from the
' current row of a reader by the data portal's child fetch. A single set of four fields backs
' ILookupInfo, IComboCheckedList and IWebLookupInfo, so every interface sees the same values.
' DepartmentLookupInfoList creates the items.
Imports Calvefen.Vision.Platform.Core

Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Reporting
Imports System.ComponentModel

Namespace Service
    <Serializable()>
    Public NotInheritable Class DepartmentLookupInfo
        Inherits CalvefenReadOnlybase(Of DepartmentLookupInfo)
        Implements ILookupInfo, IComboCheckedList, IWebLookupInfo


#Region " Business Properties and Methods "

#Region " Properties "

        Private _Id As Integer
        ''' <summary>
        ''' One property serves the Id member of all three interfaces.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer Implements ILookupInfo.Id, IComboCheckedList.Id, IWebLookupInfo.Id
            Get
                Return _Id
            End Get
        End Property

        Private _Code As String
        Public ReadOnly Property Code() As String Implements ILookupInfo.Code, IComboCheckedList.Code, IWebLookupInfo.Code
            Get
                Return _Code
            End Get
        End Property

        Private _Description As String
        Public ReadOnly Property Description() As String Implements ILookupInfo.Description, IComboCheckedList.Description, IWebLookupInfo.Description
            Get
                Return _Description
            End Get
        End Property

        Private _Active As Boolean
        ''' <summary>
        ''' Active is mapped only to IComboCheckedList and IWebLookupInfo; ILookupInfo has no Active
        ''' member here.
        ''' </summary>
        Public ReadOnly Property Active() As Boolean Implements ICombocheckedList.Active, IWebLookupInfo.Active
            Get
                Return _Active
            End Get
        End Property

#End Region

#End Region

#Region " Factory Methods "

        Private Sub New()
            ' require use of factory methods
        End Sub

        ''' <summary>
        ''' Friend, so only code in this assembly creates items, and the reader must already be on a
        ''' row.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As DepartmentLookupInfo
            Return DataPortal.FetchChild(Of DepartmentLookupInfo)(dr)
        End Function

#End Region

#Region " Database Interaction "

#Region " Data-Access Methods "

        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            With edr
                ' Reads the same four columns as DepartmentInfo, so both classes stay in step with
                ' the department table.
                _Id = .GetInteger("DepartmentId")
                _Code = .GetString("Code")
                _Description = .GetString("Description")
                _Active = .GetBoolean("IsActive")
            End With

        End Sub

#End Region

#End Region

    End Class
End Namespace
