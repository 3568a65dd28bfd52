' Holds one sort code lookup row as a read-only CSLA child and exposes it through
' IComboCheckedList. The owning list calls GetObject for each reader row. GetObject goes through
' DataPortal.FetchChild, which in CSLA calls the private Child_Fetch with that same reader.
' Child_Fetch copies the id, code and description into private fields that have no setters, so the
' values never change after loading.
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core
Imports Csla

Namespace Reporting.Service

    <Serializable()>
    Public NotInheritable Class SortCodeLookupInfo
        Inherits CalvefenReadOnlyBase(Of SortCodeLookupInfo)
        Implements IComboCheckedList

#Region " Business Methods "

        ''' <summary>
        ''' Filled only by Child_Fetch from the SortCodeId column.
        ''' </summary>
        Private _Id As Integer
        Private _Description As String
        Private _Code As String

        ''' <summary>
        ''' Overrides the base Id and also serves as the IComboCheckedList id.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer Implements IComboCheckedList.Id
            Get
                Return Me._Id
            End Get
        End Property

        Public ReadOnly Property Description As String Implements IComboCheckedList.Description
            Get
                Return Me._Description
            End Get
        End Property

        Public ReadOnly Property Code As String Implements IComboCheckedList.Code
            Get
                Return Me._Code
            End Get
        End Property

        ''' <summary>
        ''' Always True, because the owning list's query returns only rows whose ServiceActive is 1.
        ''' </summary>
        Public ReadOnly Property Active As Boolean Implements IComboCheckedList.Active
            Get
                Return True
            End Get
        End Property

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Private constructor; instances come only from GetObject.
        ''' </summary>
        Private Sub New()
            ' require use of factory methods
        End Sub

        ''' <summary>
        ''' Friend so that only code in this assembly, such as SortCodeLookupInfoList, can build an
        ''' item from an open reader positioned on a row.
        ''' </summary>
        Friend Shared Function GetObject(dr As ExtendedSafeDataReader) As SortCodeLookupInfo
            Return DataPortal.FetchChild(Of SortCodeLookupInfo)(dr)
        End Function
#End Region

#Region " Data Access "

        ''' <summary>
        ''' Loads a <see cref="SortCodeLookupInfo"/> object from the given SafeDataReader.
        ''' </summary>
        ''' <param name="edr">The SafeDataReader to use.</param>
        Private Sub Child_Fetch(edr As ExtendedSafeDataReader)

            With edr
                ' These column names must match the SELECT in SortCodeLookupInfoList, or the reads
                ' fail for every row.
                Me._Id = .GetInteger("SortCodeId")
                Me._Code = .GetString("Code")
                Me._Description = .GetString("Description")
            End With

        End Sub

#End Region

    End Class

End Namespace
