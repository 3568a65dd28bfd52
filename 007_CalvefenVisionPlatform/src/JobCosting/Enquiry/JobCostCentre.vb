' Represents one job cost centre as a read-only child object built from a single data-reader row.
' A parent list hands the reader to GetObject, which goes through the CSLA data portal to
' Child_Fetch. That method copies the row's id, code, description and blocked flag into registered
' properties. The class has no setters and its constructor is private, so every instance is filled
' from a row and stays unchanged afterwards.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Attributes
Imports Csla
Imports sc = Calvefen.Vision.Platform.Controllers
Imports Calvefen.Vision.Platform.JobCosting.Enquiry.Common


Namespace JobCosting.Enquiry


    <Serializable()> _
    Public NotInheritable Class JobCostCentre
        Inherits CalvefenReadOnlyBase(Of JobCostCentre)

#Region " Business Methods "

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' Job Cost Centre Id
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        ''' <summary>
        ''' Job Cost Centre Code
        ''' </summary>
        Public ReadOnly Property Code() As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        ''' <summary>
        ''' Job Cost Centre Description
        ''' </summary>
        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Combines code and description for display. For example, code "A1" and description
        ''' "Labour" give "A1 (Labour)". A Nothing description formats as empty text, which leaves
        ''' empty parentheses.
        ''' </summary>
        Public ReadOnly Property DisplayText() As String
            Get
                Return String.Format("{0} ({1})", Code, Description)
            End Get
        End Property


        Private Shared ReadOnly _BlockedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Blocked)

        ''' <summary>
        ''' Job Cost Centre Blocked Status
        ''' </summary>
        Public ReadOnly Property Blocked() As Boolean
            Get
                Return GetProperty(_BlockedProperty)
            End Get
        End Property

#End Region

#Region " PortalCode "

        Private Sub New()
            ' require use of factory methods
        End Sub

        ''' <summary>
        ''' Reads only the reader's current row and does not advance it, so the caller must already
        ''' have called Read.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As Data.ExtendedSafeDataReader) As JobCostCentre
            Return DataPortal.FetchChild(Of JobCostCentre)(dr)
        End Function

        Private Overloads Sub Child_Fetch(ByVal edr As Data.ExtendedSafeDataReader)

            With edr

                ' LoadProperty writes the values directly and bypasses authorization and
                ' validation, which is what lets these read-only properties be filled.
                LoadProperty(_IdProperty, .GetInteger("JobCostCentreId"))
                LoadProperty(_CodeProperty, .GetString("Code"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_BlockedProperty, .GetBoolean("Blocked"))

            End With

        End Sub

#End Region

    End Class

End Namespace
