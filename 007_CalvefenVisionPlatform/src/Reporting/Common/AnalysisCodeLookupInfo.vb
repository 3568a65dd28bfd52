' Represents one analysis code as a read-only entry for a checked combo list. Each entry is either
' the placeholder built by NewObject or a row copied by Child_Fetch. The list class calls
' NewObject once for its leading entry and GetObject for each reader row. GetObject hands the
' reader to the CSLA data portal, which constructs the object and invokes Child_Fetch.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Reporting.Common

    <Serializable>
    Public Class AnalysisCodeLookupInfo
        Inherits CalvefenReadOnlyBase(Of AnalysisCodeLookupInfo)
        Implements IComboCheckedList

#Region " Business Methods "

        Private _Id As Integer
        Private _code As String
        Private _description As String

        Public Overrides ReadOnly Property Id() As Integer Implements IComboCheckedList.Id
            Get
                Return (Me._Id)
            End Get
        End Property

        Public ReadOnly Property Code() As String Implements IComboCheckedList.Code
            Get
                Return (Me._code)
            End Get
        End Property

        Public ReadOnly Property Description() As String Implements IComboCheckedList.Description
            Get
                Return (Me._description)
            End Get
        End Property

        ''' <summary>
        ''' The CustomersActive, SuppliersActive and AccountsActive columns are not read into this
        ''' object, so filtering on them is done in the query that feeds the reader.
        ''' </summary>
        Public ReadOnly Property Active() As Boolean Implements IComboCheckedList.Active
            Get
                Return True 'assume lookups are always active
            End Get
        End Property
#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Private so that instances come only from the factory methods; the CSLA data portal can
        ''' still create one for FetchChild.
        ''' </summary>
        Private Sub New()
            ' prevent direct creation
        End Sub


        Friend Shared Function NewObject() As AnalysisCodeLookupInfo

            Dim analysisCodeLookupInfo As New AnalysisCodeLookupInfo
            With analysisCodeLookupInfo
                ' Id -1 and the text (None) mark the placeholder, and Description is then copied
                ' from Code, so both read (None).
                ._Id = -1
                ._code = "(None)"
            End With
            analysisCodeLookupInfo._description = analysisCodeLookupInfo._code
            Return analysisCodeLookupInfo

        End Function

        Friend Shared Function GetObject( _
                        ByVal dr As ExtendedSafeDataReader) As AnalysisCodeLookupInfo

            Return DataPortal.FetchChild(Of AnalysisCodeLookupInfo)(dr)

        End Function

        Private Overloads Sub Child_Fetch( _
                        ByVal dr As ExtendedSafeDataReader)

            With dr
                ' These column names must match the SELECT in AnalysisCodeLookupInfoList, which
                ' supplies AnalysisCodeId, Code and Description among its columns.
                Me._Id = .GetInteger("AnalysisCodeId")
                Me._code = .GetString("Code")
                Me._description = .GetString("Description")
            End With

        End Sub

#End Region

    End Class

End Namespace
