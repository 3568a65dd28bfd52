' Builds a read-only sub-project entry from the current row of a data reader. GetObject passes the
' reader to the CSLA data portal as a child fetch, and the portal calls Child_Fetch to load the
' id, code and name from that row. The reader must already be positioned on a row, because
' Child_Fetch reads the row but never advances it. The list class drives that positioning.
Imports Csla
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core.Data

Namespace GeneralLedger.Enquiry

  <Serializable()> _
  Public Class SubProjectInfo
    Inherits Core.CalvefenReadOnlyBase(Of SubProjectInfo)

#Region " Business Properties "


    ''' <summary>
    ''' Gets the Project Id
    ''' </summary>

    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id() As Integer
      Get
        Return Me.GetProperty(_IdProperty)
      End Get
    End Property

    ''' <summary>
    ''' Gets the Project Code
    ''' </summary>

    Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
    Public ReadOnly Property Code() As String
      Get
        Return Me.GetProperty(_CodeProperty)
      End Get
    End Property

    ''' <summary>
    ''' Gets the Project Name
    ''' </summary>

    Private Shared ReadOnly _NameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Name)
    Public ReadOnly Property Name() As String
      Get
        Return Me.GetProperty(_NameProperty)
      End Get
    End Property

#End Region

#Region " Constructor "

    ''' <summary>
    ''' Kept private so instances are created only by the data portal through GetObject.
    ''' </summary>
    Private Sub New()
      ' Require use of factory methods
    End Sub

#End Region

#Region " Factory Methods "

    Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As SubProjectInfo
      Return DataPortal.FetchChild(Of SubProjectInfo)(edr)
    End Function

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Properties are filled with LoadProperty because their public accessors have no setters. The
    ''' reader's ProjectId column supplies Id, and Code and Name come from columns with the same
    ''' names.
    ''' </summary>
    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

      With edr
        LoadProperty(_IdProperty, .GetInteger("ProjectId"))
        LoadProperty(_CodeProperty, .GetString("Code"))
        LoadProperty(_NameProperty, .GetString("Name"))
      End With

    End Sub


#End Region

  End Class

End Namespace
