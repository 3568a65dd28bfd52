' Ties a license to one machine. The stored computer name, read from and written to a Constraint
' XML element, must match the machine name reported by GetComputerNameCommand, ignoring case. That
' command runs through the CSLA data portal, so the name comes from wherever the portal executes
' DataPortal_Execute, which depends on portal configuration. Validate fetches the name again on
' every call, and InvalidConstraintInfo calls Validate.
Imports System.Xml
Imports Calvefen.Vision.Platform.Licensing
Imports Csla

Namespace Licensing.ConstraintTypes
<Serializable()> _
Public Class ComputerConstraint
    Inherits ConstraintBase

#Region " Bussiness Properties "

    Private _ComputerName As String = String.Empty
    Public Property ComputerName() As String
        Get
            Return _ComputerName
        End Get
        Set(ByVal Value As String)

            ' Only a real change sets _IsDirty; this comparison is case-sensitive, although
            ' Validate ignores case.
            If _ComputerName.Equals(Value) = False Then
                _ComputerName = Value
                _IsDirty = True
            End If

        End Set
    End Property


#End Region

    Public Overrides ReadOnly Property InvalidConstraintInfo() As InvalidSiteLicenseConstraint
        Get
            If Not Validate() Then
                Return New InvalidSiteLicenseConstraint(_Name, _ComputerName, InvalidSiteLicenseConstraintTypes.ComputerName)
            Else
                Return Nothing
            End If
        End Get
    End Property

    Friend Shared Function GetComputerName() As String

        Dim cmd As New GetComputerNameCommand
        ' DataPortal.Execute returns the executed command, so the result must be reassigned to
        ' read the name it filled in.
        cmd = DataPortal.Execute(cmd)
        Return cmd.ComputerName

    End Function

#Region " Constructors "

    Friend Sub New()
        _Name = "Computer Constraint"
        _Description = "The Computer Constraint constrains the user to a specified computer."
        _InValidMessage = "The Computer name of the license is invalid."
    End Sub

#End Region

#Region " XML Load/Save Methods "

    Friend Overrides Sub FromXml(XmlData As String)
        Dim xmlTempReader As New XmlDocument()
        xmlTempReader.LoadXml(XmlData)
        FromXml(xmlTempReader.SelectSingleNode("/Constraint"))
    End Sub

    Friend Overrides Sub FromXml(ItemNode As XmlNode)
        If ItemNode Is Nothing Then Throw New ArgumentNullException("The license data is null.")

        Dim dataNode As XmlNode = ItemNode.SelectSingleNode("ComputerName/text()")
        If dataNode IsNot Nothing Then
            ' A missing ComputerName element keeps the empty default, so Validate fails against
            ' the machine name.
            _ComputerName = dataNode.Value
        End If
    End Sub

    Friend Overrides Sub ToXmlString(ByRef xmlWriter As System.Xml.XmlTextWriter)
        With xmlWriter
            .WriteStartElement("Constraint")
            .WriteElementString("Name", _Name)
            .WriteElementString("Type", Me.GetType.ToString)
            .WriteElementString("Description", _Description)
            .WriteElementString("ComputerName", _ComputerName)
            .WriteEndElement()
        End With
    End Sub

#End Region

#Region " Validation "

    Friend Overrides Function Validate() As Boolean
        ' Both sides are upper-cased with the current culture before comparing, so "host-a"
        ' matches "HOST-A".
        If _ComputerName.ToUpper = GetComputerName.ToUpper Then
            Return True
        Else
            Return False
        End If
    End Function
#End Region

#Region " Command Methods "
    ''' <summary>
    ''' Serializable so the data portal can carry the command to where it executes and back with
    ''' _ComputerName set.
    ''' </summary>
    <Serializable()> _
    Private Class GetComputerNameCommand
        Inherits CommandBase

        Private _ComputerName As String = String.Empty
        Public ReadOnly Property ComputerName() As String
            Get
                Return _ComputerName
            End Get
        End Property

        Public Sub New()
        End Sub

        Protected Overrides Sub DataPortal_Execute()
            _ComputerName = System.Environment.MachineName
        End Sub

    End Class
#End Region


End Class
End Namespace
