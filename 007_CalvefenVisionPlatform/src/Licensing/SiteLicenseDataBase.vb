Imports System.Xml

Namespace Licensing

    <Serializable()>
    Public MustInherit Class SiteLicenseDataBase
        Implements ISiteLicenseData

        ''' <summary>
        ''' Subclasses set this when a value changes. Saved clears it once the data has been
        ''' written.
        ''' </summary>
        Protected Friend _IsDirty As Boolean = False

#Region " Serialisation Details "

        ''' <summary>
        ''' Gets whether the object has unsaved changes.
        ''' </summary>
        ''' <remarks></remarks>
        Friend Overridable ReadOnly Property IsDirty() As Boolean
            Get
                Return _IsDirty
            End Get
        End Property

        ''' <summary>
        ''' Saves the current state of the object.
        ''' </summary>
        ''' <remarks></remarks>
        Friend Overridable Sub Saved() Implements ISiteLicenseData.Saved
            ' This clears only this object's flag. Lists such as ThirdPartyModules clear each item
            ' in turn.
            _IsDirty = False
        End Sub

        ''' <summary>
        ''' Serializes the object to XML.
        ''' </summary>
        ''' <param name="xmlWriter"></param>
        ''' <remarks></remarks>
        Friend MustOverride Sub ToXmlString(ByRef xmlWriter As XmlTextWriter) Implements ISiteLicenseData.ToXmlString

#End Region

    End Class

End Namespace
