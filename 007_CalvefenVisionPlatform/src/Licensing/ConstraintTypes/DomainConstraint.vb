' Ties a licence to one user domain by storing a domain name and comparing it, ignoring case, with
' the domain reported by a small command run through the CSLA data portal. FromXml reads only the
' Domain element from the licence text, while ToXmlString writes the fixed name, type and
' description alongside it. Validate drives both InValidMessage in the base class and
' InvalidConstraintInfo here, so each of those reads triggers a new data portal call.
' GetDomainName returns the same command result without any comparison.
Imports System.Xml
Imports Csla

Namespace Licensing.ConstraintTypes

    ''' -----------------------------------------------------------------------------
    ''' Project	 : Calvefen.Vision.Platform.Licensing.ConstraintTypes
    ''' Class	 : DomainConstraint
    ''' 
    ''' ----------------------------------------------------------------------------- 
    ''' <summary>
    '''   Constrains the company licence to a single domain.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    <Serializable()> _
    Public Class DomainConstraint
        Inherits ConstraintBase

#Region " DomainConstraint - Member Variables "

        Private _Domain As String

#End Region

#Region " DomainConstraint - Constructor "

        ''' <exclude /> 
        Friend Sub New()
            ' The name, description and message are fixed for this class and are never read back
            ' from XML. The domain starts empty so that the setter and Validate can call methods
            ' on it before anything is loaded.
            _Domain = String.Empty
            _Name = "Domain Constraint"
            _Description = "The Domain Constraint constrains the user to a specified domain."
            _InValidMessage = "The Domain name of the license is invalid."
        End Sub

#End Region

#Region " DomainConstraint - Public Properties  "

        ''' <summary>
        '''   Gets or sets the domain name the license will validate against.
        ''' </summary>
        ''' 
        ''' <value>The domain name string.</value>
        ''' 
        Public Property Domain() As String

            Get

                Return _Domain

            End Get

            Set(ByVal Value As String)

                ' Only a real change raises the dirty flag, so assigning the current value leaves
                ' the object clean.
                If (_Domain.Equals(Value) = False) Then

                    _Domain = Value
                    _IsDirty = True

                End If

            End Set

        End Property

#End Region

#Region "  ConstraintBase - Method Overrides  "

        ''' <exclude /> 
        Friend Overrides Sub FromXml( _
                ByVal XmlData As String)
      
            Dim doc As New XmlDocument
            doc.LoadXml(XmlData)
            ' If the root element is not Constraint, SelectSingleNode returns Nothing and the node
            ' overload throws ArgumentNullException.
            Me.FromXml(doc.SelectSingleNode("/Constraint"))

        End Sub

        ''' <exclude /> 
        Friend Overrides Sub FromXml( _
                ByVal ItemNode As XmlNode)

            If ItemNode Is Nothing Then
                Throw New ArgumentNullException("The license data is null.")
            End If

            ' Get the Domain Name.
            Dim labelNode As XmlNode = ItemNode.SelectSingleNode("Domain/text()")

            ' A missing Domain element, or an empty one with no text node, leaves the current
            ' value in place; for a new object that value is the empty string.
            If labelNode IsNot Nothing Then
                _Domain = labelNode.Value
            End If

        End Sub

        ''' <exclude /> 
        Friend Overrides Sub ToXmlString( _
            ByRef xmlWriter As System.Xml.XmlTextWriter)

            With xmlWriter

                .WriteStartElement("Constraint")
                .WriteElementString("Name", _Name)
                ' Type records the full runtime class name, namespace included, so the stored
                ' constraint identifies the class that wrote it.
                .WriteElementString("Type", Me.GetType().ToString())
                .WriteElementString("Description", _Description)
                .WriteElementString("Domain", _Domain)
                .WriteEndElement()

            End With


        End Sub

#End Region

#Region " ConstraintBase - Validation and Constraint Checking Logic "

        ''' <exclude /> 
        Friend Overrides Function Validate() As Boolean

            ' Both sides are upper-cased before Equals, so CORP and corp match. The local domain
            ' is the Environment.UserDomainName value read inside GetDomainCommand.
            If Me.Domain.ToUpper.Equals _
                (DataPortal.Execute(Of GetDomainCommand)(New GetDomainCommand).Domain.ToUpper) Then

                Return True

            Else

                Return False

            End If

        End Function

#End Region

#Region "  DomainConstraint - Retrieval Commands  "

        ''' <exclude /> 
        Public Overrides ReadOnly Property InvalidConstraintInfo() As InvalidSiteLicenseConstraint

            Get

                ' Returns Nothing when the constraint passes. Otherwise it packages the constraint
                ' name and the licensed domain, not the detected one, with the DomainName type.
                If Me.Validate() = False Then
                    Return New InvalidSiteLicenseConstraint(Me._Name, Me._Domain, InvalidSiteLicenseConstraintTypes.DomainName)
                Else
                    Return Nothing
                End If


            End Get

        End Property

        ''' <exclude /> 
        Friend Shared Function GetDomainName() As String
            ' Runs the same command as Validate and returns the raw domain without upper-casing
            ' it.
            Return DataPortal.Execute(Of GetDomainCommand)(New GetDomainCommand).Domain
        End Function

        ''' <exclude /> 
        <Serializable()> _
        Private Class GetDomainCommand
            Inherits CommandBase

            ' Member Variables.
            Private _Domain As String = String.Empty

            ' Public Properties.
            Public ReadOnly Property Domain() As String
                Get

                    Return _Domain

                End Get
            End Property

            ' DataPortal Implementation Methods.
            Protected Overrides Sub DataPortal_Execute()

                ' Runs wherever the data portal executes commands, so with a remote portal this is
                ' the user domain of the server process.
                _Domain = System.Environment.UserDomainName

            End Sub

        End Class

#End Region

    End Class

End Namespace
