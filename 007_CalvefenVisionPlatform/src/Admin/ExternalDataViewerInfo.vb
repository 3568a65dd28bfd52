' Describes one external data viewer entry read from a data row: its key, command, display texts,
' order, header flag, viewer type and two icons. Child_Fetch copies the current row and turns the
' optional Icon bytes into a 32-pixel and a 16-pixel image. When the column is null or cannot be
' decoded, it falls back to the built-in ExternalApplications icons. Dispose releases both images,
' so the owner should dispose the object once it no longer needs them.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports System.IO
Imports Csla

Namespace Admin

<Serializable()> Public Class ExternalDataViewerInfo
  Inherits CalvefenReadOnlyBase(Of ExternalDataViewerInfo)
  Implements IDisposable

  Private _Id As Integer
  Private _Name, _Command, _Caption, _Title, _Tooltip As String
  Private _Order As Integer
  Private _Image, _LargeImage As System.Drawing.Image
  Private _HeaderLine As Boolean
  Private _ViewerType As String

  Public Overrides ReadOnly Property Id() As Integer
    Get
      Return _Id
    End Get
  End Property

  Public ReadOnly Property Name() As String
    Get
      Return _Name
    End Get
  End Property

  Public ReadOnly Property Command() As String
    Get
      Return _Command
    End Get
  End Property

  Public ReadOnly Property Caption() As String
    Get
      Return _Caption
    End Get
  End Property

  Public ReadOnly Property Title() As String
    Get
      Return _Title
    End Get
  End Property

  Public ReadOnly Property Tooltip() As String
    Get
      Return _Tooltip
    End Get
  End Property

  Public ReadOnly Property Order() As Integer
    Get
      Return _Order
    End Get
  End Property

  Public ReadOnly Property Image() As System.Drawing.Image
    Get
      Return _Image
    End Get
  End Property

  Public ReadOnly Property LargeImage() As System.Drawing.Image
    Get
      Return _LargeImage
    End Get
  End Property

  Public ReadOnly Property HeaderLine() As Boolean
    Get
      Return _HeaderLine
    End Get
  End Property

  Public ReadOnly Property ViewerType() As String
    Get
      Return _ViewerType
    End Get
  End Property

#Region "IDisposable Support"

  Public Sub Dispose() Implements IDisposable.Dispose
    ' Each image is disposed and its field cleared, so a second Dispose call does nothing.
    If Not Me.Image Is Nothing Then
      Me.Image.Dispose()
      _Image = Nothing
    End If
    If Not Me.LargeImage Is Nothing Then
      Me.LargeImage.Dispose()
      _LargeImage = Nothing
    End If
  End Sub

#End Region

#Region "Factory Methods"

  Private Sub New()

  End Sub

  Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As ExternalDataViewerInfo

    Return DataPortal.FetchChild(Of ExternalDataViewerInfo)(dr)

  End Function

#End Region

#Region "Data Access"

  Private Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)

    With dr

      _Id = .GetInteger("ExternalDataViewerId")
      ' Name is taken from the KeyCode column.
      _Name = .GetString("KeyCode")
      _ViewerType = .GetString("ViewerType")
      _Command = .GetString("Command")
      _Caption = .GetString("Caption")
      _Title = .GetString("Title")
      _Tooltip = .GetString("Tooltip")
      _Order = .GetInteger("Order")
      _HeaderLine = .GetBoolean("HeaderLine")
      Try
        If Not .IsDBNull("Icon") Then
          ' The memory stream is left open, since Image.FromStream needs its stream for as long as
          ' the image lives.
          Dim bmp As System.Drawing.Image = Global.System.Drawing.Image.FromStream(New MemoryStream(DirectCast(.GetValue("Icon"), Byte())))
          ' An icon already at a target size is reused as is; otherwise it is scaled. A 32x32 icon
          ' becomes LargeImage itself, with a new 16x16 copy for Image, while a 48x48 icon yields
          ' two scaled copies.
          _LargeImage = If(bmp.Width = 32 AndAlso bmp.Height = 32, bmp, New System.Drawing.Bitmap(bmp, 32, 32))
          _Image = If(bmp.Width = 16 AndAlso bmp.Height = 16, bmp, New System.Drawing.Bitmap(bmp, 16, 16))
          ' The decoded image is disposed only when neither field kept it, as in the 48x48 case.
          If Not bmp Is _LargeImage AndAlso Not bmp Is _Image Then bmp.Dispose()
        Else
          _LargeImage = My.Resources.ExternalApplications32
          _Image = My.Resources.ExternalApplications16
        End If
      Catch ex As System.Exception
        _LargeImage = My.Resources.ExternalApplications32
        _Image = My.Resources.ExternalApplications16
      End Try

    End With

  End Sub

#End Region

End Class

End Namespace
