' Builds a flat, read-only snapshot of the site license for display. GetLicense loads the license,
' and SetLicProperties copies its suite name, serial number, validity and component objects into
' fields. SetLicProperties also reduces all rental constraints to the one with the fewest days
' left. Text fields start as "-", so a snapshot made with the public constructor, or from a
' license without rentals, still shows a placeholder.
Imports Calvefen.Vision.Platform.Security

Namespace Licensing

    ''' <summary>
    ''' This is the Site License Information which will be displayed on the toolbar
    ''' (for breadcrumbs menu)
    ''' </summary>
    ''' <remarks></remarks>
    ''' 
    Public Class SiteLicenseInfo

        ''' <summary>
        ''' Placeholders kept until SetLicProperties runs. ExpiryDate and DaysLeft stay "-" when the
        ''' license has no rental constraint.
        ''' </summary>
        Private _isValidLicense As Boolean = False
        Private _serialNumber As String = "-"
        Private _versionNumber As String = "-"
        Private _suiteName As String = "-"
        Private _expiryDate As String = "-"
        Private _daysLeft As String = "-"
        ''' <summary>
        ''' These stay Nothing for an object made with the public constructor, so callers must check
        ''' them before use.
        ''' </summary>
        Private _issuer As Licensing.Issuer
        Private _product As Licensing.Product
        Private _customer As Licensing.Customer
        Private _suite As Licensing.Suite
        Private _features As Licensing.Features
        Private _limits As Licensing.Limits
        Private _modules As Modules
        Private _thirdPartyModules As ThirdPartyModules

        Public ReadOnly Property IsValidLicense() As Boolean
            Get
                Return _isValidLicense
            End Get
        End Property

        Public ReadOnly Property SerialNumber() As String
            Get
                Return _serialNumber
            End Get
        End Property

        Public ReadOnly Property VersionNumber() As String
            Get
                Return _versionNumber
            End Get
        End Property

        Public ReadOnly Property SuiteName() As String
            Get
                Return _suiteName
            End Get
        End Property

        Public ReadOnly Property ExpiryDate() As String
            Get
                Return _expiryDate
            End Get
        End Property

        Public ReadOnly Property DaysLeft() As String
            Get
                Return _daysLeft
            End Get
        End Property

        Public ReadOnly Property Issuer() As Licensing.Issuer
            Get
                Return _issuer
            End Get
        End Property

        Public ReadOnly Property Product() As Licensing.Product
            Get
                Return _product
            End Get
        End Property

        Public ReadOnly Property Customer() As Licensing.Customer
            Get
                Return _customer
            End Get
        End Property

        Public ReadOnly Property Suite() As Licensing.Suite
            Get
                Return _suite
            End Get
        End Property

        Public ReadOnly Property Features() As Licensing.Features
            Get
                Return _features
            End Get
        End Property

        Public ReadOnly Property Limits() As Licensing.Limits
            Get
                Return _limits
            End Get
        End Property

        <System.ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Visible)> _
        <System.ComponentModel.TypeConverter(GetType(System.ComponentModel.ExpandableObjectConverter))> _
        <System.ComponentModel.Category("Modules")> _
        Public ReadOnly Property Modules() As Modules
            Get
                Return _modules
            End Get
        End Property
        
        <System.ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Visible)> _
        <System.ComponentModel.TypeConverter(GetType(System.ComponentModel.ExpandableObjectConverter))> _
        <System.ComponentModel.Category("Third Party Modules")> _
        Public ReadOnly Property ThirdPartyModules() As ThirdPartyModules
            Get
                Return _thirdPartyModules
            End Get
        End Property

        ''' <summary>
        ''' Gets the _license. 
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetLicense() As Licensing.SiteLicenseInfo
            ' Each call loads the license again and builds a new snapshot, with nothing cached
            ' here.
            Return New SiteLicenseInfo(True)
        End Function

        ''' <summary>
        ''' Default constructor.
        ''' </summary>
        ''' <remarks></remarks>
        ''' 
        Public Sub New()
        End Sub

        ''' <summary>
        ''' The Boolean only tells this loading constructor apart from the public empty one; its
        ''' value is never read. Any failure while loading or copying the license reaches the caller
        ''' through the rethrow.
        ''' </summary>
        Private Sub New(Create As Boolean)

            Try

                Dim LoadedLic As Licensing.SiteLicense = Licensing.SiteLicense.GetInValidatedSiteLicense

                SetLicProperties(LoadedLic)

            Catch ex As Exception
                Throw
            End Try
        End Sub


        Private Sub SetLicProperties(ExistingLic As Licensing.SiteLicense)

            With ExistingLic

                _suiteName = .Suite.Name
                _serialNumber = .Product.SerialNumber
                _isValidLicense = .IsValidLicense
                ' The version comes from the running application's file version, not from the
                ' license.
                _versionNumber = VersionDetails.ApplicationFileVersion

                For Each constr As Licensing.ConstraintBase In .Constraints

                    If TypeOf (constr) Is Licensing.IRental Then

                        Dim rental As Licensing.IRental = TryCast(constr, Licensing.IRental)

                        ' OrElse short-circuits on "-", so the first rental is taken without
                        ' converting "-" to a number, which would throw. After that, a rental
                        ' replaces the stored one only with strictly fewer days left. For rentals
                        ' with 40, 15 and 15 days, the first 15-day rental's expiry date is kept.
                        If _expiryDate = "-" OrElse rental.RentalDaysLeft < Convert.ToInt32(_daysLeft) Then
                            _expiryDate = rental.ExpiryDate.ToShortDateString
                            _daysLeft = rental.RentalDaysLeft.ToString
                        End If

                    End If

                Next

                _issuer = .Issuer
                _product = .Product
                _suite = .Suite
                _customer = .Customer


                _thirdPartyModules = .ThirdPartyModules


                _features = .Features
                _limits = .Limits

                _modules = .Modules
                _thirdPartyModules = .ThirdPartyModules

            End With

        End Sub

    End Class


End Namespace
