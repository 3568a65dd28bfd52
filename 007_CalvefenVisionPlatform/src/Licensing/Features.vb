' Keeps the licensed features as a typed list. It rebuilds the list from XML by reading each
' child's Type text and creating that class through its non-public parameterless constructor. Each
' new feature then reads its own fields from the same node. ToXmlString writes the features back
' inside a Features element, so the two methods round-trip. The explicit ISiteLicenseData
' implementations forward to the Friend Saved and ToXmlString methods.
Imports System.Xml
Imports System.Reflection
Imports Calvefen.Vision.Platform.Licensing.FeatureTypes

Namespace Licensing

    ''' -----------------------------------------------------------------------------
    ''' Project	 : Calvefen.Vision.Platform.Licensing
    ''' Class	 : Features
    ''' 
    ''' ----------------------------------------------------------------------------- 
    ''' <summary>
    '''     Collection object used to hold a generic list of features. Gives a typed
    '''     implementation in order to provide design time functionality.  
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    <Serializable()> _
    Public Class Features
        Inherits List(Of FeatureBase)
        Implements ISiteLicenseData


#Region "  Public Design Time Members "

        ''' <exclude /> 
        Friend Shared Function FromXml( _
                        ByVal ItemNode As XmlNode) As Features

            If ItemNode Is Nothing Then
                ' A missing node returns Nothing, not an empty list, so callers must check for
                ' Nothing.
                Return Nothing
            End If

            Dim features As New Features

            ' Children with no Type text, such as comments or whitespace, are skipped without
            ' error.
            For Each featureNode As XmlNode In ItemNode.ChildNodes

                ' Get the feature type.
                Dim typeNode As XmlNode = featureNode.SelectSingleNode("Type/text()")

                If typeNode IsNot Nothing Then

                    ' The lookup ignores case and returns Nothing instead of throwing. The written
                    ' name carries no assembly, so it resolves only for types in this assembly or
                    ' the core library.
                    Dim featureType As System.Type = System.Type.GetType(typeNode.Value, False, True)

                    ' A type that resolves but does not derive from FeatureBase is rejected before
                    ' any object is created.
                    If featureType IsNot Nothing AndAlso _
                        Not GetType(FeatureBase).IsAssignableFrom(featureType) Then
                        Throw New InvalidCastException("The feature type is not a license feature.")
                    End If

                    ' Only a non-public parameterless constructor is looked up, such as
                    ' StandardFeature's Friend Sub New, so each feature class must declare one.
                    Dim newFeature As FeatureBase = _
                        DirectCast(featureType _
                            .GetConstructor(BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, System.Type.EmptyTypes, Nothing).Invoke( _
                                Nothing), FeatureBase)

                    newFeature.FromXml(featureNode)
                    ' Features are added in document order, which ToXmlString later keeps.
                    features.Add(DirectCast(newFeature, FeatureBase))

                End If

            Next

            Return features

        End Function

        ''' <exclude /> 
        Public Shared Function FromXml( _
                        ByVal XmlData As String) As Features

            Dim doc As New XmlDocument
            doc.LoadXml(XmlData)

            Return Features.FromXml(doc.SelectSingleNode("/Features"))

        End Function

        ''' <exclude /> 
        Friend Shared Function GetNewFeaturesList() As Features

            Return New Features

        End Function

        Private Sub New()
        End Sub

        ''' <exclude /> 
        Friend Sub Saved()
            ' Marks each feature saved in list order; an empty list does nothing.
            For indexer As Integer = 0 To Count - 1
                Me(indexer).Saved()
            Next
        End Sub

        Private Sub ISiteLicenseData_Saved() Implements ISiteLicenseData.Saved
            Saved()
        End Sub

        ''' <exclude /> 
        Friend Sub ToXmlString( _
            ByRef xmlWriter As System.Xml.XmlTextWriter)

            With xmlWriter
                .WriteStartElement("Features")

                ' Each feature writes its own element, so the XML order matches the list order.
                For indexer As Integer = 0 To Count - 1
                    Me(indexer).ToXmlString(xmlWriter)
                Next

                ' Close off the main features node.
                .WriteEndElement()

            End With

        End Sub

        Private Sub ISiteLicenseData_ToXmlString( _
            ByRef xmlWriter As System.Xml.XmlTextWriter) Implements ISiteLicenseData.ToXmlString

            ToXmlString(xmlWriter)

        End Sub

#End Region

#Region " Public Methods "

        ''' <summary>
        ''' Feature name comparison - 
        ''' </summary>
        ''' 
        Public Function Contains(ByVal FeatureName As String) As Boolean

            For Each feature As FeatureBase In Me

                ' The comparison ignores case, so a feature named Reports matches reports.
                ' FeatureName must not be Nothing, because ToUpper is called on it. This overload
                ' compares names only, unlike List.Contains.
                If feature.Name.ToUpper = FeatureName.ToUpper Then
                    Return True
                End If

            Next

            Return False

        End Function

#End Region

    End Class

End Namespace
