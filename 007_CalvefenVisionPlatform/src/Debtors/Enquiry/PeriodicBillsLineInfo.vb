' Defines a read-only child object that holds one line of a periodic bill, built from a single row
' of an ExtendedSafeDataReader. A parent passes the reader, already positioned on a row, to
' GetObject. The CSLA data portal then creates the instance through the private constructor and
' calls Child_Fetch, which copies the row's columns into the registered properties with
' LoadProperty. Every public property is a getter over one registered PropertyInfo field, so
' values never change after the fetch. The line's type decides whether the account fields hold a
' ledger account or a product, and whether unit of measure is filled at all.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core

Namespace Debtors.Enquiry

    ''' <summary>
    ''' The Serializable attribute lets CSLA serialize the object, which it needs to move the object
    ''' through the data portal or to clone it.
    ''' </summary>
    <Serializable()> _
    Public Class PeriodicBillsLineInfo
        Inherits CalvefenReadOnlyBase(Of PeriodicBillsLineInfo)

#Region " Business Properties "

        ''' <summary>
        ''' Each shared PropertyInfo is registered once per type and serves as the key that
        ''' GetProperty reads and LoadProperty writes. Id overrides the base class member and is
        ''' loaded from the PeriodicBillId column, not from a column of its own for the line.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' TransactionNumber is loaded from the PeriodicBillNumber column.
        ''' </summary>
        Private Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionNumber)
        Public ReadOnly Property TransactionNumber() As String
            Get
                Return GetProperty(_TransactionNumberProperty)
            End Get
        End Property

        ''' <summary>
        ''' LineNo is copied straight from the LineNo column, and nothing in this class checks it
        ''' for order or uniqueness.
        ''' </summary>
        Protected Shared ReadOnly _LineNoProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.LineNo)
        Public ReadOnly Property LineNo() As Integer
            Get
                Return GetProperty(_LineNoProperty)
            End Get
        End Property

        ''' <summary>
        ''' AccountType is set only when the row's SalesLineTypeId is GL, IC or IR. Any other value
        ''' leaves the property at the enum's default.
        ''' </summary>
        Protected Shared ReadOnly _AccountTypeProperty As PropertyInfo(Of SalesLineType) = RegisterProperty(Of SalesLineType)(Function(c) c.AccountType)
        Public ReadOnly Property AccountType() As SalesLineType
            Get
                Return GetProperty(_AccountTypeProperty)
            End Get
        End Property

        ''' <summary>
        ''' AccountTypeName gives the enum member's name, so a GL line shows "GL". A line whose type
        ''' matched no branch in Child_Fetch shows the name of the default value, or its number if
        ''' no member has that value.
        ''' </summary>
        Public ReadOnly Property AccountTypeName() As String
            Get
                Return AccountType.ToString
            End Get
        End Property

        ''' <summary>
        ''' Account holds AccountId for GL lines and ProductId for IC and IR lines, so callers must
        ''' read AccountType to know which kind of key it is.
        ''' </summary>
        Private Shared ReadOnly _AccountProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.Account)
        Public ReadOnly Property Account() As Integer
            Get
                Return GetProperty(_AccountProperty)
            End Get
        End Property

        ''' <summary>
        ''' AccountCode follows the same switch as Account, holding either AccountCode or
        ''' ProductCode depending on the line type.
        ''' </summary>
        Protected Shared ReadOnly _AccountCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountCode)
        Public ReadOnly Property AccountCode() As String
            Get
                Return GetProperty(_AccountCodeProperty)
            End Get
        End Property

        ''' <summary>
        ''' AccountDescription likewise holds either AccountDescription or ProductDescription,
        ''' chosen by the line type.
        ''' </summary>
        Protected Shared ReadOnly _AccountDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountDescription)
        Public ReadOnly Property AccountDescription() As String
            Get
                Return GetProperty(_AccountDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Quantity, UnitCharge, Charge and Total are each read from their own column. This class
        ''' computes none of them and does not check that they agree with each other.
        ''' </summary>
        Protected Shared ReadOnly _QuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Quantity)
        Public ReadOnly Property Quantity() As Decimal
            Get
                Return GetProperty(_QuantityProperty)
            End Get
        End Property

        Protected Shared ReadOnly _UnitChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.UnitCharge)
        Public ReadOnly Property UnitCharge() As Decimal
            Get
                Return GetProperty(_UnitChargeProperty)
            End Get
        End Property


        Protected Shared ReadOnly _ChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Charge)
        Public ReadOnly Property Charge() As Decimal
            Get
                Return GetProperty(_ChargeProperty)
            End Get
        End Property


        Protected Shared ReadOnly _TotalProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Total)
        Public ReadOnly Property Total() As Decimal
            Get
                Return GetProperty(_TotalProperty)
            End Get
        End Property

        ''' <summary>
        ''' Analysis holds the AnalysisCodeId, and the two properties after it carry that analysis
        ''' code's code and description from the same row.
        ''' </summary>
        Protected Shared ReadOnly _AnalysisProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.Analysis)
        Public ReadOnly Property Analysis() As Integer
            Get
                Return GetProperty(_AnalysisProperty)
            End Get
        End Property

        Protected Shared ReadOnly _AnalysisCodeCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AnalysisCodeCode)
        Public ReadOnly Property AnalysisCodeCode() As String
            Get
                Return GetProperty(_AnalysisCodeCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _AnalysisCodeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AnalysisCodeDescription)
        Public ReadOnly Property AnalysisCodeDescription() As String
            Get
                Return GetProperty(_AnalysisCodeDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Discount is filled from the DiscountPercentage column, so it holds a percentage rather
        ''' than money.
        ''' </summary>
        Protected Shared ReadOnly _DiscountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Discount)
        Public ReadOnly Property Discount() As Decimal
            Get
                Return GetProperty(_DiscountProperty)
            End Get
        End Property

        ''' <summary>
        ''' DiscountAmount is filled from the column named Discount, so the property names and
        ''' column names are crossed between these two.
        ''' </summary>
        Private Shared ReadOnly _DiscountAmountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.DiscountAmount)
        Public ReadOnly Property DiscountAmount() As Decimal
            Get
                Return GetProperty(_DiscountAmountProperty)
            End Get
        End Property


        ''' <summary>
        ''' Location, LocationCode and LocationDescription are loaded for every line type, unlike
        ''' unit of measure.
        ''' </summary>
        Protected Shared ReadOnly _LocationProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.Location)
        Public ReadOnly Property Location() As Integer
            Get
                Return GetProperty(_LocationProperty)
            End Get
        End Property

        Protected Shared ReadOnly _LocationCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LocationCode)
        Public ReadOnly Property LocationCode() As String
            Get
                Return GetProperty(_LocationCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _LocationDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LocationDescription)
        Public ReadOnly Property LocationDescription() As String
            Get
                Return GetProperty(_LocationDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' PricingMethod is converted by GetEnum from the PricingMethodId column.
        ''' </summary>
        Protected Shared ReadOnly _PricingMethodProperty As PropertyInfo(Of PricingMethod) = RegisterProperty(Of PricingMethod)(Function(c) c.PricingMethod)
        Public ReadOnly Property PricingMethod() As PricingMethod
            Get
                Return GetProperty(_PricingMethodProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ProjectProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.Project)
        Public ReadOnly Property Project() As Integer
            Get
                Return GetProperty(_ProjectProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ProjectCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProjectCode)
        Public ReadOnly Property ProjectCode() As String
            Get
                Return GetProperty(_ProjectCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ProjectDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProjectDescription)
        Public ReadOnly Property ProjectDescription() As String
            Get
                Return GetProperty(_ProjectDescriptionProperty)
            End Get
        End Property

        Protected Shared ReadOnly _SalesRepresentativeProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.SalesRepresentative)
        Public ReadOnly Property SalesRepresentative() As Integer
            Get
                Return GetProperty(_SalesRepresentativeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _SalesRepresentativeCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesRepresentativeCode)
        Public ReadOnly Property SalesRepresentativeCode() As String
            Get
                Return GetProperty(_SalesRepresentativeCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _SalesRepresentativeNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesRepresentativeName)
        Public ReadOnly Property SalesRepresentativeName() As String
            Get
                Return GetProperty(_SalesRepresentativeNameProperty)
            End Get
        End Property


        ''' <summary>
        ''' Tax is the tax value read from the row, not derived here from TaxCode or Charge.
        ''' </summary>
        Protected Shared ReadOnly _TaxProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Tax)
        Public ReadOnly Property Tax() As Decimal
            Get
                Return GetProperty(_TaxProperty)
            End Get
        End Property


        ''' <summary>
        ''' TaxCode holds TaxCodeId; TaxCodeCode and TaxCodeDescription carry the matching code and
        ''' description.
        ''' </summary>
        Protected Shared ReadOnly _TaxCodeProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.TaxCode)
        Public ReadOnly Property TaxCode() As Integer
            Get
                Return GetProperty(_TaxCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TaxCodeCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TaxCodeCode)
        Public ReadOnly Property TaxCodeCode() As String
            Get
                Return GetProperty(_TaxCodeCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TaxCodeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TaxCodeDescription)
        Public ReadOnly Property TaxCodeDescription() As String
            Get
                Return GetProperty(_TaxCodeDescriptionProperty)
            End Get
        End Property


        ''' <summary>
        ''' UnitChargeIncl is read from its own column, separately from UnitCharge, and is not
        ''' calculated from UnitCharge and Tax.
        ''' </summary>
        Protected Shared ReadOnly _UnitChargeInclProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.UnitChargeIncl)
        Public ReadOnly Property UnitChargeIncl() As Decimal
            Get
                Return GetProperty(_UnitChargeInclProperty)
            End Get
        End Property

        ''' <summary>
        ''' UnitOfMeasure and the two properties after it are loaded only for IC and IR lines. On GL
        ''' lines they keep their default values.
        ''' </summary>
        Protected Shared ReadOnly _UnitOfMeasureProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.UnitOfMeasure)
        Public ReadOnly Property UnitOfMeasure() As Integer
            Get
                Return GetProperty(_UnitOfMeasureProperty)
            End Get
        End Property

        Protected Shared ReadOnly _UnitOfMeasureCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.UnitOfMeasureCode)
        Public ReadOnly Property UnitOfMeasureCode() As String
            Get
                Return GetProperty(_UnitOfMeasureCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _UnitOfMeasureDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.UnitOfMeasureDescription)
        Public ReadOnly Property UnitOfMeasureDescription() As String
            Get
                Return GetProperty(_UnitOfMeasureDescriptionProperty)
            End Get
        End Property
#End Region

#Region " Constructors "

        ''' <summary>
        ''' The private constructor stops callers from creating the object with New, so instances
        ''' come only from GetObject through the data portal, which builds them by reflection.
        ''' </summary>
        Private Sub New()

        End Sub

#End Region

#Region " Child Data Access "

        ''' <summary>
        ''' GetObject reads the reader's current row and does not call Read. The caller must advance
        ''' the reader before each call and reuse it for the following lines.
        ''' </summary>
        Public Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As PeriodicBillsLineInfo
            Return DataPortal.FetchChild(Of PeriodicBillsLineInfo)(edr)

        End Function

        ''' <summary>
        ''' The data portal finds and calls Child_Fetch by name when FetchChild runs, which is why
        ''' it can be Private. It must keep this name and parameter type to be found.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                ' LoadProperty is used instead of a setter because every property is read-only. It
                ' also writes the value without raising change or rule processing.
                LoadProperty(_IdProperty, .GetInteger("PeriodicBillId"))
                LoadProperty(_TransactionNumberProperty, .GetString("PeriodicBillNumber"))

                LoadProperty(_LineNoProperty, .GetInteger("LineNo"))

                ' SalesLineTypeId is read again in each condition until one matches. The GL branch
                ' takes the ledger account columns, while the IC and IR branches take the product
                ' columns.
                If .GetEnum(Of SalesLineType)("SalesLineTypeId") = SalesLineType.GL Then
                    LoadProperty(_AccountTypeProperty, SalesLineType.GL)
                    LoadProperty(_AccountProperty, .GetInteger("AccountId"))
                    LoadProperty(_AccountCodeProperty, .GetString("AccountCode"))
                    LoadProperty(_AccountDescriptionProperty, .GetString("AccountDescription"))
                ElseIf .GetEnum(Of SalesLineType)("SalesLineTypeId") = SalesLineType.IC Then
                    LoadProperty(_AccountTypeProperty, SalesLineType.IC)
                    LoadProperty(_AccountProperty, .GetInteger("ProductId"))
                    LoadProperty(_AccountCodeProperty, .GetString("ProductCode"))
                    LoadProperty(_AccountDescriptionProperty, .GetString("ProductDescription"))

                    ' Unit of measure columns are read here for IC lines, while the GL branch
                    ' skips them.
                    LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
                    LoadProperty(_UnitOfMeasureCodeProperty, .GetString("UnitOfMeasureCode"))
                    LoadProperty(_UnitOfMeasureDescriptionProperty, .GetString("UnitOfMeasureDescription"))
                ' The IR branch loads exactly the same columns as IC. It differs only in the
                ' AccountType it stores.
                ElseIf .GetEnum(Of SalesLineType)("SalesLineTypeId") = SalesLineType.IR Then
                    LoadProperty(_AccountTypeProperty, SalesLineType.IR)
                    LoadProperty(_AccountProperty, .GetInteger("ProductId"))
                    LoadProperty(_AccountCodeProperty, .GetString("ProductCode"))
                    LoadProperty(_AccountDescriptionProperty, .GetString("ProductDescription"))
                    LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
                    LoadProperty(_UnitOfMeasureCodeProperty, .GetString("UnitOfMeasureCode"))
                    LoadProperty(_UnitOfMeasureDescriptionProperty, .GetString("UnitOfMeasureDescription"))
                End If

                ' From here on, every column is loaded whatever the line type, so the row must
                ' supply all of them even for GL lines.
                LoadProperty(_DescriptionProperty, .GetString("Description"))

                LoadProperty(_QuantityProperty, .GetDecimal("Quantity"))
                LoadProperty(_UnitChargeProperty, .GetDecimal("UnitCharge"))

                LoadProperty(_ChargeProperty, .GetDecimal("Charge"))
                LoadProperty(_TotalProperty, .GetDecimal("Total"))

                LoadProperty(_AnalysisProperty, .GetInteger("AnalysisCodeId"))
                LoadProperty(_AnalysisCodeCodeProperty, .GetString("AnalysisCodeCode"))
                LoadProperty(_AnalysisCodeDescriptionProperty, .GetString("AnalysisCodeDescription"))

                ' The percentage and the amount come from separate columns, and neither is derived
                ' from the other here.
                LoadProperty(_DiscountProperty, .GetDecimal("DiscountPercentage"))
                LoadProperty(_DiscountAmountProperty, .GetDecimal("Discount"))

                LoadProperty(_LocationProperty, .GetInteger("LocationId"))
                LoadProperty(_LocationCodeProperty, .GetString("LocationCode"))
                LoadProperty(_LocationDescriptionProperty, .GetString("LocationDescription"))

                ' GetEnum turns the PricingMethodId column into the PricingMethod enum.
                LoadProperty(_PricingMethodProperty, .GetEnum(Of PricingMethod)("PricingMethodId"))

                LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))
                LoadProperty(_ProjectCodeProperty, .GetString("ProjectCode"))
                LoadProperty(_ProjectDescriptionProperty, .GetString("ProjectDescription"))

                ' Sales representative id, code and name come as a group from the same row.
                LoadProperty(_SalesRepresentativeProperty, .GetInteger("SalesRepresentativeId"))
                LoadProperty(_SalesRepresentativeCodeProperty, .GetString("SalesRepresentativeCode"))
                LoadProperty(_SalesRepresentativeNameProperty, .GetString("SalesRepresentativeName"))

                ' The four tax-related values and UnitChargeIncl are the last columns read, and
                ' the line holds its full state once they are loaded.
                LoadProperty(_TaxProperty, .GetDecimal("Tax"))
                LoadProperty(_TaxCodeProperty, .GetInteger("TaxCodeId"))
                LoadProperty(_TaxCodeCodeProperty, .GetString("TaxCodeCode"))
                LoadProperty(_TaxCodeDescriptionProperty, .GetString("TaxCodeDescription"))
                LoadProperty(_UnitChargeInclProperty, .GetDecimal("UnitChargeIncl"))

            End With
        End Sub

#End Region

    End Class
End Namespace
