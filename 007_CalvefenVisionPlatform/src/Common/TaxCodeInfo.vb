' Holds a read-only copy of one tax code row for display lists, filled from a reader that the
' caller has already moved onto a row. TaxCodeInfoList calls the Friend GetObject once per row it
' reads. That call goes through DataPortal.Fetch into DataPortal_Fetch, which copies the columns
' into plain fields with no further database access.
Imports System.Data.SqlClient
Imports Csla
Imports System.ComponentModel.DataAnnotations
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Cache


Namespace Common

    <Serializable()> _
    Public NotInheritable Class TaxCodeInfo
        Inherits CalvefenReadOnlyBase(Of TaxCodeInfo)

#Region " Properties "


        Private _Id As Integer
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return _Id
            End Get
        End Property

        Private _Code As String
        Public ReadOnly Property Code() As String
            Get
                Return _Code
            End Get
        End Property

        Private _Description As String
        Public ReadOnly Property Description() As String
            Get
                Return _Description
            End Get
        End Property

        ''' <summary>
        ''' Display text for the base tax code. For example, base code VAT with description Standard
        ''' becomes "VAT (Standard)"; the text is empty when there is no base.
        ''' </summary>
        Private _BaseTax As String
        Public ReadOnly Property BaseTax() As String
            Get
                Return _BaseTax
            End Get
        End Property

        Private _BaseTaxId As Integer
        Public ReadOnly Property BaseTaxId() As Integer
            Get
                Return _BaseTaxId
            End Get
        End Property

        ''' <summary>
        ''' Initialised with Nothing, which for a Decimal is 0.
        ''' </summary>
        Private _Rate As Decimal = Nothing
        Public ReadOnly Property Rate() As Decimal
            Get
                Return _Rate
            End Get
        End Property


        Private _Active As Boolean
        Public ReadOnly Property Active() As Boolean
            Get
                Return _Active
            End Get
        End Property

        Private _CalculationOrder As TaxCode.TaxCalculationOrder
        Public ReadOnly Property CalculationOrder() As TaxCode.TaxCalculationOrder
            Get
                Return _CalculationOrder
            End Get
        End Property

        Private _Threshold As Decimal
        Public ReadOnly Property Threshold As Decimal
            Get
                Return _Threshold
            End Get
        End Property
#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Friend, so only code in this assembly, such as TaxCodeInfoList, can build items from an
        ''' open reader.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As TaxCodeInfo
            Return DataPortal.Fetch(Of TaxCodeInfo)(dr)
        End Function

#End Region

#Region " Constructors "

        Private Sub New()
        End Sub

#End Region

#Region " Data Access "

        Private Sub DataPortal_Fetch(ByVal dr As ExtendedSafeDataReader)

            With dr
                _Id = .GetInteger("TaxCodeId")
                _Code = .GetString("Code")
                _Description = .GetString("Description")
                _Rate = .GetDecimal("TaxRate")
                _BaseTaxId = .GetInteger("BaseTaxCodeId")
                ' The BaseTaxCode and BaseTaxDescription columns are read only when BaseTaxCodeId
                ' is above zero. A row with no base, whose joined columns come back null from
                ' TaxCodeInfoList's LEFT OUTER JOIN, never has them read.
                _BaseTax = If(BaseTaxId > 0, String.Format("{0} ({1})", .GetString("BaseTaxCode"), .GetString("BaseTaxDescription")), String.Empty)
                _Active = .GetBoolean("IsActive")
                ' CType turns the stored integer into TaxCode.TaxCalculationOrder without checking
                ' that it is one of the declared values 0 to 2.
                _CalculationOrder = CType(.GetInteger("TaxCalculationOrderId"), TaxCode.TaxCalculationOrder)
                _Threshold = .GetDecimal("Threshold")
            End With
        End Sub

#End Region

    End Class

End Namespace
