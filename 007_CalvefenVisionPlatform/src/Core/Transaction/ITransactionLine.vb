' Defines an editable line on top of the CSLA editable business object interface. It adds
' processing, copying, notes and a way to mark the line dirty.
Imports Calvefen.Vision.Platform.Core.ExtendedProperties

Namespace Core.Transaction

    Public Interface ITransactionLine
        Inherits Csla.Core.IEditableBusinessObject


#Region " Methods "

        ''' <exclude />
        Sub DoProcess()

        Function Copy() As ITransactionLine

#End Region


#Region " Properties "

        Property Notes As String

#End Region

        Sub MarkAsDirty()

    End Interface

End Namespace
