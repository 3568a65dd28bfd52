Imports System.Xml

Namespace Licensing.FeatureTypes

    ''' -----------------------------------------------------------------------------
    ''' Project	 : Calvefen.Vision.Platform.Licensing.FeatureTypes
    ''' Class	 : StandardFeature
    ''' 
    ''' ----------------------------------------------------------------------------- 
    ''' <summary>
    '''   Represents a feature that requires no parameters or validation checks to 
    '''   use.  A perfect example of a StandardFeature is an application within the
    '''   Vision suite of products.  Either the vendor grants or denies the right 
    '''   to use a the application, but no parameters are passed and no checks in
    '''   code are required before granting or denying the user access to the 
    '''   feature.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    <Serializable()> _
    Public Class StandardFeature
        Inherits FeatureBase

        ''' <exclude /> 
        Friend Sub New()
        End Sub

#Region "  FeatureBase - Method Overrides  "

        ''' <exclude /> 
        Friend Overrides Sub FromXml(ByVal XmlData As String)
            ' Expects a single feature document whose root element is Feature. Any other root
            ' gives Nothing here, and the node overload then throws ArgumentNullException.
            Dim doc As New XmlDocument
            doc.LoadXml(XmlData)
            Me.FromXml(doc.SelectSingleNode("/Feature"))
        End Sub

        ''' <exclude /> 
        Friend Overrides Sub FromXml(ByVal ItemNode As XmlNode)

            If ItemNode Is Nothing Then
                Throw New ArgumentNullException("The license data is null.")
            End If

            ' Get the feature name.
            Dim nameNode As XmlNode = ItemNode.SelectSingleNode("Name/text()")

            ' An element that is absent or empty has no text node, so the field keeps its current
            ' value, which is empty for a new feature.
            If nameNode IsNot Nothing Then
                _Name = nameNode.Value
            End If

            ' Get the Feature Description.
            Dim descriptionNode As XmlNode = ItemNode.SelectSingleNode("Description/text()")

            If descriptionNode IsNot Nothing Then
                _Description = descriptionNode.Value
            End If

            Dim levelNode As XmlNode = ItemNode.SelectSingleNode("Level/text()")

            If levelNode IsNot Nothing Then
                ' Convert.ToInt32 throws FormatException for non-numeric text and
                ' OverflowException outside the Int32 range.
                _Level = Convert.ToInt32(levelNode.Value)
            End If

        End Sub

        Friend Overrides Sub ToXmlString( _
            ByRef xmlWriter As System.Xml.XmlTextWriter)

            With xmlWriter
                .WriteStartElement("Feature")
                .WriteElementString("Name", _Name)
                ' Writes the namespace-qualified type name with no assembly name. Features.FromXml
                ' reads it back to choose the class to construct, so renaming or moving a feature
                ' class breaks existing licence XML.
                .WriteElementString("Type", Me.GetType().ToString())
                .WriteElementString("Description", _Description)
                .WriteElementString("Level", _Level.ToString())
                .WriteEndElement()
            End With

        End Sub

#End Region

    End Class

End Namespace
