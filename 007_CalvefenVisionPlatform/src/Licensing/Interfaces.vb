' Declares the licensing contracts: a constraint that validates itself and supplies an
' invalid-constraint record, a feature with a numeric level, a rental with start and expiry dates
' and days left, and site licence data that can be written out as XML. All are Friend, so only
' code in this assembly can implement or use them.
Option Explicit On
Option Strict On

Imports Calvefen.Vision.Platform.Validation

Namespace Licensing

    Friend Interface IConstraint
        Inherits IValidate

#Region "  Properties  "

        ReadOnly Property Name As String
        ReadOnly Property Description As String
        ReadOnly Property InvalidConstraintInfo As InvalidSiteLicenseConstraint

#End Region

    End Interface

    Friend Interface IFeature

#Region "  Properties  "

        Property Name As String
        Property Description As String
        Property Level As Integer

#End Region

    End Interface

    Friend Interface IRental

        Function RentalDaysLeft() As Integer

#Region "  Properties  "

        Property ExpiryDate As Date
        Property StartDate As Date

#End Region

    End Interface

    ''' <summary>
    ''' Licence data that checks itself and, when the check fails, says why.
    ''' </summary>
    Friend Interface IValidate

        Function Validate() As Boolean
        ReadOnly Property InValidMessage As String

    End Interface

    Friend Interface ISiteLicenseData

        Sub Saved()

        ''' <summary>
        ''' ByRef lets the implementer replace the writer the caller passed in, not just write to
        ''' it.
        ''' </summary>
        Sub ToXmlString(ByRef xmlWriter As System.Xml.XmlTextWriter)

    End Interface

End Namespace
