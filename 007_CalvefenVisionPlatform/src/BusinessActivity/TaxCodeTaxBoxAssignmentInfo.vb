' Holds one read-only tax box assignment row, pairing a tax code with a tax box and an assignment
' type. It is built from a data reader positioned on the current row. The list loader calls
' GetObject for each row, and the data portal then runs Child_Fetch. Child_Fetch copies the ids
' and builds display text into private fields, which the properties only return.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions

Namespace BusinessActivity
    <Serializable()>
    Public Class TaxCodeTaxBoxAssignmentInfo
        Inherits CalvefenReadOnlyBase(Of TaxCodeTaxBoxAssignmentInfo)

#Region "private variables "

        ''' <summary>
        ''' These fields are set once in Child_Fetch and nothing in the class changes them
        ''' afterwards.
        ''' </summary>
        Private _Id As Integer
        Private _TaxCodeId As Integer
        Private _TaxCode As String
        Private _TaxBoxId As Integer
        Private _TaxBox As String
        Private _TaxBoxAssignmentType As String


#End Region


#Region "Business Properties"

        Public Overrides ReadOnly Property Id As Integer
            Get

                Return _Id

            End Get
        End Property

        Public ReadOnly Property TaxCodeId As Integer
            Get

                Return _TaxCodeId

            End Get
        End Property

        Public ReadOnly Property TaxCode As String
            Get

                Return _TaxCode

            End Get
        End Property

        Public ReadOnly Property TaxBoxId As Integer
            Get

                Return _TaxBoxId

            End Get
        End Property

        Public ReadOnly Property TaxBox As String
            Get

                Return _TaxBox

            End Get
        End Property

        Public ReadOnly Property TaxBoxAssignmentType As String
            Get
                Return _TaxBoxAssignmentType
            End Get
        End Property

#End Region

#Region "Factory Methods"

        ''' <summary>
        ''' Private constructor used by the factory function
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub New()
            'not intended to be called
        End Sub

        ''' <summary>
        ''' populates the underlying object from datareader
        ''' </summary>
        ''' <param name="dr">Extended safe datareader</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As TaxCodeTaxBoxAssignmentInfo
            Return DataPortal.FetchChild(Of TaxCodeTaxBoxAssignmentInfo)(dr)
        End Function

#End Region

#Region "Child"

        Private Shadows Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)

            With dr

                ' The column names read here must match the aliases produced by the
                ' TaxCodeTaxBoxAssignmentInfoList query: TaxCode, TaxDescription, TaxBoxCode and
                ' TaxBoxDescription.
                _Id = .GetInteger("TaxBoxAssignmentId")
                _TaxCodeId = .GetInteger("TaxCodeId")
                ' Builds display text as code followed by the description in brackets; code A1
                ' with description Sales gives "A1 (Sales)".
                _TaxCode = String.Format("{0} ({1})", .GetString("TaxCode"), .GetString("TaxDescription"))
                _TaxBoxId = .GetInteger("TaxBoxId")
                _TaxBox = String.Format("{0} ({1})", .GetString("TaxBoxCode"), .GetString("TaxBoxDescription"))
                ' Reads the type id column as the TaxBoxAssignmentType enum, takes the member name
                ' and passes it through ToFriendlyName for display. Only that text is kept, not
                ' the numeric id.
                _TaxBoxAssignmentType = .GetEnum(Of Core.Enumerations.TaxBoxAssignmentType)("TaxBoxAssignmentTypeId").ToString.ToFriendlyName

            End With

        End Sub

#End Region

    End Class
End Namespace
