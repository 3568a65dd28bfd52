Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace GeneralLedger.Enquiry

    ''' <summary>
    ''' Define object type for Account Service Action History
    ''' </summary>
    Public Class AccountServiceActionHistory
        Inherits Common.Enquiry.ServiceActionHistory(Of AccountServiceActionHistory)

#Region " Declarations "


        ''' <summary>
        ''' Starts as Account from the constructor. The setter stays public, so callers can still
        ''' change it afterwards.
        ''' </summary>
        Private _ObjectTypeId As ObjectType


#End Region

#Region " Properties "

        ''' <summary>
        ''' Define fixed ObjectType for Account object
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Property ObjectTypeId() As ObjectType
            Get
                Return _ObjectTypeId
            End Get
            Set(ByVal value As ObjectType)
                _ObjectTypeId = value
            End Set
        End Property

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Overridden constructor to set fixed value of account object type for Service Action history
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()
            ' Every new instance starts with the account object type, before any caller sets a
            ' value.
            ObjectTypeId = ObjectType.Account
        End Sub

#End Region

    End Class

End Namespace
