' Turns rows of a shared data reader into a read-only list of service model bulletin entries. A
' parent fetch that already holds the reader calls ServiceModelBulletinInfoList.GetList. The
' list's Child_Fetch reads every remaining row and asks ServiceModelBulletinInfo.GetObject to copy
' each row's columns. The reader is owned by the caller; nothing here opens or closes it.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Service.Enquiry

  <Serializable()> _
  Public Class ServiceModelBulletinInfo
    Inherits CalvefenReadOnlyBase(Of ServiceModelBulletinInfo)

#Region " Properties "
        ''' <summary>
        ''' Values live in plain private fields rather than registered CSLA properties. They are
        ''' assigned only in Child_Fetch and have no public setters.
        ''' </summary>
        Private _Id As Integer
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return _Id
            End Get
        End Property

        Private _Code As String
        Public ReadOnly Property Code As String
            Get
                Return _Code
            End Get
        End Property

        Private _Description As String
        Public ReadOnly Property Description As String
            Get
                Return _Description
            End Get
        End Property

        Private _Active As Boolean
        Public ReadOnly Property Active As Boolean
            Get
                Return _Active
            End Get
        End Property

        Private _ActivationDate As Date?
        Public ReadOnly Property ActivationDate As Date?
            Get
                Return _ActivationDate
            End Get
        End Property

        Private _Remarks As String
        Public ReadOnly Property Remarks As String
            Get
                Return _Remarks
            End Get
        End Property


#End Region

#Region " Business Methods "

#End Region

#Region " Factory Methods "

    Private Sub New()
        ' Prevent direct Creation
    End Sub

    Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As ServiceModelBulletinInfo
      Return DataPortal.FetchChild(Of ServiceModelBulletinInfo)(edr)
    End Function

        ''' <summary>
        ''' ActivationDate is read as nullable, so a database null gives Nothing instead of a
        ''' default date. The ServiceModelId column supplies Id.
        ''' </summary>
        Protected Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                _Id = .GetInteger("ServiceModelId")
                _Code = .GetString("Code")
                _Description = .GetString("Description")
                _Active = .GetBoolean("IsActive")
                _ActivationDate = .GetNullableDateTime("ActivationDate")
                _Remarks = .GetString("Remarks")
            End With
        End Sub

#End Region

  End Class

  <Serializable()> _
  Public Class ServiceModelBulletinInfoList

    Inherits CalvefenReadOnlyListBase(Of ServiceModelBulletinInfoList, ServiceModelBulletinInfo)

#Region " Authorization Rules "

#End Region

#Region " Business Methods "

#End Region

#Region " Factory Methods "

    Private Sub New()
      ' Prevent direct Creation
    End Sub

    ''' <summary>
    ''' The reader must be positioned just before the bulletin rows, because the loop consumes every
    ''' row that remains.
    ''' </summary>
    Friend Shared Function GetList(ByVal edr As ExtendedSafeDataReader) As ServiceModelBulletinInfoList
      Return DataPortal.FetchChild(Of ServiceModelBulletinInfoList)(edr)
    End Function

    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

      ' The flags are lowered so Add is allowed and no per-row ListChanged events fire during the
      ' load.
      IsReadOnly = False
      RaiseListChangedEvents = False

      Try

        ' Reads until the result set ends, so an empty result leaves an empty list.
        While edr.Read
          Me.Add(ServiceModelBulletinInfo.GetObject(edr))
        End While



      Finally
        ' In the Finally block, so the list goes back to read-only with events on even when a row
        ' fails to load.
        IsReadOnly = True
        RaiseListChangedEvents = True
      End Try

    End Sub

#End Region

  End Class

End Namespace
