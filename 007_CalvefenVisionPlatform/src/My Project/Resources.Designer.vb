Option Strict On
Option Explicit On

Namespace My.Resources

    ''' <summary>
    ''' The project's resources: the strings come from Resources.resx; the images are blank images of
    ''' the size their names give (16 or 32 pixels square).
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("Calvefen.Vision.Platform.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property BIC_COMMON_UPGRADE_SCRIPT() As String
            Get
                Return ResourceManager.GetString("BIC_COMMON_UPGRADE_SCRIPT")
            End Get
        End Property

        Friend ReadOnly Property NewCustomDashboard() As String
            Get
                Return ResourceManager.GetString("NewCustomDashboard")
            End Get
        End Property

        Private Function Blank(ByVal size As Integer) As Global.System.Drawing.Bitmap
            Return New Global.System.Drawing.Bitmap(size, size)
        End Function

        Friend ReadOnly Property CustomScheduler16() As Global.System.Drawing.Bitmap
            Get
                Return Blank(16)
            End Get
        End Property

        Friend ReadOnly Property CustomScheduler32() As Global.System.Drawing.Bitmap
            Get
                Return Blank(32)
            End Get
        End Property

        Friend ReadOnly Property Dashboard16() As Global.System.Drawing.Bitmap
            Get
                Return Blank(16)
            End Get
        End Property

        Friend ReadOnly Property Dashboard32() As Global.System.Drawing.Bitmap
            Get
                Return Blank(32)
            End Get
        End Property

        Friend ReadOnly Property Error16() As Global.System.Drawing.Bitmap
            Get
                Return Blank(16)
            End Get
        End Property

        Friend ReadOnly Property ExternalApplications16() As Global.System.Drawing.Bitmap
            Get
                Return Blank(16)
            End Get
        End Property

        Friend ReadOnly Property ExternalApplications32() As Global.System.Drawing.Bitmap
            Get
                Return Blank(32)
            End Get
        End Property

        Friend ReadOnly Property ExternalApplicationsWeb16() As Global.System.Drawing.Bitmap
            Get
                Return Blank(16)
            End Get
        End Property

        Friend ReadOnly Property ExternalApplicationsWeb32() As Global.System.Drawing.Bitmap
            Get
                Return Blank(32)
            End Get
        End Property

        Friend ReadOnly Property JobScheduler16() As Global.System.Drawing.Bitmap
            Get
                Return Blank(16)
            End Get
        End Property

        Friend ReadOnly Property JobScheduler32() As Global.System.Drawing.Bitmap
            Get
                Return Blank(32)
            End Get
        End Property

        Friend ReadOnly Property ReportsAnalytics16() As Global.System.Drawing.Bitmap
            Get
                Return Blank(16)
            End Get
        End Property

        Friend ReadOnly Property ReportsAnalytics32() As Global.System.Drawing.Bitmap
            Get
                Return Blank(32)
            End Get
        End Property

        Friend ReadOnly Property ServiceRequestScheduler16() As Global.System.Drawing.Bitmap
            Get
                Return Blank(16)
            End Get
        End Property

        Friend ReadOnly Property ServiceRequestScheduler32() As Global.System.Drawing.Bitmap
            Get
                Return Blank(32)
            End Get
        End Property

        Friend ReadOnly Property Warning16() As Global.System.Drawing.Bitmap
            Get
                Return Blank(16)
            End Get
        End Property

    End Module

End Namespace
