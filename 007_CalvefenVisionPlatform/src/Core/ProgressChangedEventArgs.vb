Namespace Core
    ''' <summary>
    ''' Carries a progress count and its total, and works out the percentage each time it is read
    ''' rather than storing it.
    ''' </summary>
    Public Class ProgressChangedEventArgs
        Inherits EventArgs

#Region " Fields "

        Public Readonly ProgressValue As Integer
        Private _TotalProgress As Integer

#End Region

        ''' <summary>
        ''' Neither argument is checked, so a negative value under a positive total gives a negative
        ''' percentage, for example -1 of 4 gives -25.
        ''' </summary>
        Public Sub New(ByVal progressValue As Integer,
                       ByVal totalProgress As Integer)
            Me.ProgressValue = progressValue
            Me._TotalProgress = totalProgress
        End Sub

#Region " Properties "

        ''' <summary>
        ''' Division is done in floating point and CInt rounds halves to even, so 1 of 8 gives 12
        ''' while 3 of 8 gives 38.
        ''' </summary>
        Public ReadOnly Property ProgressPercentage As Integer
            Get
                ' A zero total, or a value above the total, reports 100 and avoids dividing by
                ' zero. For example, 3 of 4 gives 75.
                Return If(Me.TotalProgress = 0 OrElse Me.TotalProgress < ProgressValue,
                          100,
                          CInt(Me.ProgressValue / Me.TotalProgress * 100))
            End Get
        End Property

        Public ReadOnly Property TotalProgress As Integer
            Get
                Return _TotalProgress
            End Get
        End Property
#End Region

    End Class
End Namespace
