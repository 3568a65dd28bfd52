' Holds a license's constraints as a list. It is built from a Constraints XML element by creating
' one constraint object per child, with the class chosen by the type name in that child's Type
' element. Saved, ToXmlString, Validate, InValidMessage and InvalidContraintInfoList each visit
' every constraint in order and combine the results. Instances come only from FromXml or
' GetNewConstraintsList, because the constructor is private.
Imports System.Xml
Imports System.Text
Imports Calvefen.Vision.Platform.Common

Namespace Licensing
<Serializable()> Public Class Constraints
    Inherits List(Of ConstraintBase)
    Implements ISiteLicenseData, IValidate

    Friend Shared Function FromXml(ItemNode As XmlNode) As Constraints
        ' A missing element gives Nothing rather than an empty list.
        If ItemNode Is Nothing Then Return Nothing

        Dim list As New Constraints

        Dim nodeList As XmlNodeList = ItemNode.ChildNodes
        Dim iChildNode As Integer
        For iChildNode = 0 To nodeList.Count - 1
            Dim childNode As XmlNode = nodeList(iChildNode)

            'declare data nodes
            Dim dataNode As XmlNode

            dataNode = childNode.SelectSingleNode("Type/text()")
            ' Children without a Type element are skipped.
            If dataNode IsNot Nothing Then

                ' Resolved without throwing and ignoring case; a resolved type outside
                ' ConstraintBase is rejected before anything is created.
                Dim constraintType As Type = Type.GetType(dataNode.Value, False, True)
                If constraintType IsNot Nothing AndAlso Not GetType(ConstraintBase).IsAssignableFrom(constraintType) Then
                    Throw New InvalidCastException("The license constraint type is invalid.")
                End If

                ' Needs a non-public parameterless instance constructor, which the constraint
                ' types declare as Friend Sub New; the new object then reads the rest of its own
                ' element.
                Dim constraint As ConstraintBase = CType(constraintType.GetConstructor(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic, Nothing, New Type() {}, Nothing).Invoke(Nothing), ConstraintBase)
                constraint.FromXml(childNode)

                list.Add(constraint)

            End If

        Next

        Return list

    End Function

    Friend Shared Function FromXml(ByVal XmlData As String) As Constraints

        Dim xmlTempReader As New XmlDocument()
        xmlTempReader.LoadXml(XmlData)
        Return FromXml(xmlTempReader.SelectSingleNode("/Constraints"))

    End Function

    Friend Shared Function GetNewConstraintsList() As Constraints
        Return New Constraints
    End Function

    Private Sub New()
        ' require use of factory method
    End Sub

    Friend Sub Saved() Implements ISiteLicenseData.Saved
        Dim i As Integer
        For i = 0 To Me.Count - 1
            Me(i).Saved()
        Next
    End Sub

    Friend Sub ToXmlString(ByRef xmlWriter As System.Xml.XmlTextWriter) Implements ISiteLicenseData.ToXmlString
        With xmlWriter
            .WriteStartElement("Constraints")

            Dim i As Integer
            For i = 0 To Me.Count - 1
                Me(i).ToXmlString(xmlWriter)
            Next

            .WriteEndElement()
        End With

    End Sub

    Friend Overloads Function Validate() As Boolean Implements IValidate.Validate
        Dim isValid As Boolean = True
        ' Does not stop at the first failure, so every constraint is validated and date
        ' constraints update their day counts.
        For index = 0 To Me.Count - 1
            If Not Me(index).Validate Then
                isValid = False
            End If
        Next
        Return isValid
    End Function

    Friend Overloads ReadOnly Property InValidMessage() As String Implements IValidate.InValidMessage
        Get
            ' Each non-empty message gets a trailing CRLF; an empty list gives an empty string.
            Dim inValidMessages As New StringBuilder(String.Empty)
            For index = 0 To Me.Count - 1
                If Not String.IsNullOrEmpty(Me(index).InValidMessage) Then
                    inValidMessages.Append(Me(index).InValidMessage & vbCrLf)
                End If
            Next

            Return inValidMessages.ToString
        End Get
    End Property

    Friend Function InvalidContraintInfoList() As List(Of InvalidSiteLicenseConstraint)
        Dim invalidConstraintInfo As New List(Of InvalidSiteLicenseConstraint)
        For index = 0 To Me.Count - 1
            ' InvalidConstraintInfo is read twice per item, and each read runs that constraint's
            ' Validate again.
            If Me(index).InvalidConstraintInfo IsNot Nothing Then
                invalidConstraintInfo.Add(Me(index).InvalidConstraintInfo)
            End If
        Next

        ' Callers get Nothing, not an empty list, when no constraint reports a problem.
        If invalidConstraintInfo.Count = 0 Then
            Return Nothing
        Else
            Return invalidConstraintInfo
        End If
    End Function

End Class
End Namespace
