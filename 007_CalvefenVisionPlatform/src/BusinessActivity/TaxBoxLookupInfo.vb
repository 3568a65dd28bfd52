Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace BusinessActivity

    ''' <summary>
    ''' Lightweight row for TaxBoxLookupInfoList. It reads only the five columns that list selects,
    ''' and its names differ from the table columns.
    ''' </summary>
    <Serializable>
    Public NotInheritable Class TaxBoxLookupInfo
        Inherits CalvefenReadOnlyBase(Of TaxBoxLookupInfo)

#Region "Business Properties"

        Private _Id As Integer
        ''' <summary>
        ''' The TaxBoxId
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides ReadOnly Property Id() As Integer
            Get

                Return _Id

            End Get
        End Property

        Private _Code As String
        ''' <summary>
        ''' The Tax Box Code
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Code() As String
            Get

                Return _Code

            End Get
        End Property

        Private _Name As String
        ''' <summary>
        ''' Holds the Description column.
        ''' </summary>
        Public ReadOnly Property Name As String
            Get
                Return _Name
            End Get
        End Property

        Private _allowAccount As Boolean
        ''' <summary>
        ''' Holds the AccountActive column.
        ''' </summary>
        Public ReadOnly Property AllowAccount As Boolean
            Get
                Return _allowAccount
            End Get
        End Property

        Private _allowTaxCode As Boolean
        ''' <summary>
        ''' Holds the TaxCodeActive column.
        ''' </summary>
        Public ReadOnly Property AllowTaxCode As Boolean
            Get
                Return _allowTaxCode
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
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As TaxBoxLookupInfo

            ' Reads the current row of a reader the caller has already advanced with Read. It does
            ' not move the reader itself.
            Return DataPortal.FetchChild(Of TaxBoxLookupInfo)(dr)

        End Function

#End Region

#Region "Data Access"

        ''' <summary>
        ''' Loads the object's properties from the datareader
        ''' </summary>
        ''' <param name="dr">Extended safe datareader</param>
        ''' <remarks></remarks>
        Private Shadows Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)


            With dr

                ' These column names must stay in the SELECT list of TaxBoxLookupInfoList.
                _Id = .GetInteger("TaxBoxId")
                _Code = .GetString("Code")
                _Name = .GetString("Description")

                _allowAccount = .GetBoolean("AccountActive")
                _allowTaxCode = .GetBoolean("TaxCodeActive")

            End With

        End Sub

#End Region

    End Class

End Namespace
