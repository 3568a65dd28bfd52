''' <summary>
''' Declares HireItem as a class whose regions contain no members.
''' </summary>
Public Class HireItem

#Region " Business Properties and Methods "

#End Region

#Region " Private Methods "


#End Region

End Class
