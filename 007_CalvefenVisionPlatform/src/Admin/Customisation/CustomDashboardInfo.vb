Imports System.Drawing
Imports System.IO
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions

Namespace Admin.Customisation

    ''' <summary>
    ''' Read-only summary of one dashboard taken from a reader row, with ready-to-use 16×16 and
    ''' 32×32 ribbon images. It implements IDisposable so those images can be released.
    ''' </summary>
    <Serializable()>
    Public Class CustomDashboardInfo

        Inherits CalvefenReadOnlyBase(Of CustomDashboardInfo)
        Implements IDisposable

#Region "Properties"

        Private _Id As Integer
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return _Id
            End Get
        End Property

        Private _Description As String
        Public ReadOnly Property Description() As String
            Get
                Return _Description
            End Get
        End Property

        Private _Caption As String
        Public ReadOnly Property Caption() As String
            Get
                Return _Caption
            End Get
        End Property

        Private _Active As Boolean
        Public ReadOnly Property Active() As Boolean
            Get
                Return _Active
            End Get
        End Property

        Private _RibbonPage As ApplicationRibbonPage
        Public ReadOnly Property RibbonPage() As ApplicationRibbonPage
            Get
                Return _RibbonPage
            End Get
        End Property

        Private _RibbonPageFriendly As String
        ''' <summary>
        ''' Computed once at fetch time from the enum name through ToFriendlyName.
        ''' </summary>
        Public ReadOnly Property RibbonPageFriendly() As String
            Get
                Return _RibbonPageFriendly
            End Get
        End Property

        Private _Tooltip As String
        Public ReadOnly Property Tooltip As String
            Get
                Return _Tooltip
            End Get
        End Property

        Private _Image As Image
        ''' <summary>
        ''' The small 16×16 image, either the stored icon itself or a scaled copy.
        ''' </summary>
        Public ReadOnly Property Image As Image
            Get
                Return _Image
            End Get
        End Property

        Private _LargeImage As Image
        ''' <summary>
        ''' The large 32×32 image, either the stored icon itself or a scaled copy.
        ''' </summary>
        Public ReadOnly Property LargeImage As Image
            Get
                Return _LargeImage
            End Get
        End Property

        Private _SortOrder As Integer
        Public ReadOnly Property SortOrder As Integer
            Get
                Return _SortOrder
            End Get
        End Property

#End Region

#Region "Factory Methods"

        ''' <summary>
        ''' Runs a full data-portal fetch on the reader's current row. The caller positions the
        ''' reader.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As CustomDashboardInfo
            Return DataPortal.Fetch(Of CustomDashboardInfo)(edr)
        End Function

#End Region

#Region "Constructor"

        Private Sub New()
            ' Require use of factory methods
        End Sub

#End Region

#Region "Data Access"

        Private Sub DataPortal_Fetch(ByVal edr As ExtendedSafeDataReader)
            _Id = edr.GetInteger("CustomDashboardId")
            _Description = edr.GetString("Title")
            _Caption = edr.GetString("Caption")
            _Active = edr.GetBoolean("IsActive")
            _RibbonPage = edr.GetEnum(Of ApplicationRibbonPage)("RibbonPageId")
            _RibbonPageFriendly = RibbonPage.ToString().ToFriendlyName()
            _Tooltip = edr.GetString("Tooltip")
            _SortOrder = edr.GetInteger("SortOrder")

            ' A stored icon is decoded once and then reused or scaled per size. For example, a
            ' 16×16 icon becomes Image directly and a new 32×32 bitmap becomes LargeImage. A 48×48
            ' icon is scaled into two new bitmaps.
            If Not edr.IsDBNull("Icon") Then

                Dim imageBuffer As Image = Image.FromStream(New MemoryStream(DirectCast(edr.GetValue("Icon"), Byte())))
                _LargeImage = If(imageBuffer.Width = 32 AndAlso imageBuffer.Height = 32, imageBuffer, New Bitmap(imageBuffer, 32, 32))
                _Image = If(imageBuffer.Width = 16 AndAlso imageBuffer.Height = 16, imageBuffer, New Bitmap(imageBuffer, 16, 16))
                ' The decoded buffer is disposed only when neither field still references it, as
                ' in the 48×48 case.
                If imageBuffer IsNot _LargeImage AndAlso imageBuffer IsNot _Image Then imageBuffer.Dispose()

            Else

                ' Without an icon, the built-in dashboard images from the resources are used
                ' instead.
                _LargeImage = My.Resources.Dashboard32
                _Image = My.Resources.Dashboard16

            End If
        End Sub

#End Region

#Region "IDisposble Implementation"

        Private disposedValue As Boolean ' To detect redundant calls

        ''' <summary>
        ''' Standard dispose pattern. disposedValue makes repeat calls do nothing, and both images
        ''' are disposed and cleared only when disposing is True.
        ''' </summary>
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    ' Dispose of managed resources here
                    If Image IsNot Nothing Then
                        Image.Dispose()
                        _Image = Nothing
                    End If

                    If LargeImage IsNot Nothing Then
                        LargeImage.Dispose()
                        _LargeImage = Nothing
                    End If
                End If

            End If
            ' The flag is set whether or not disposing is True, so a later Dispose(True) will not
            ' release the images.
            Me.disposedValue = True
        End Sub

#Region " IDisposable Support "
        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
        End Sub
#End Region

#End Region

    End Class

End Namespace
