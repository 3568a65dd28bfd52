Imports Csla
Imports Csla.Serialization
Imports System.ComponentModel.DataAnnotations
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Service

    ''' <summary>
    ''' Light-weight, read-only information object, used when retrieving a 
    ''' list of <see cref="ServiceModelBulletin"/>s
    ''' </summary>
    ''' <remarks>
    ''' This read-only object is used to display information about a 
    ''' <see cref="ServiceModelBulletin"/> when retrieving
    ''' a list of <see cref="ServiceModelBulletin"/> objects.  It could be
    ''' used when retrieving a single ServiceModelBulletinDetailInfo (as opposed to retrieving
    ''' a single <see cref="ServiceModelBulletin"/> object), though little performance gain
    ''' would be observed, as little relational data is normalized.
    ''' </remarks>
    <Serializable()>
    Public NotInheritable Class ServiceModelBulletinDetailInfo
        Inherits CalvefenReadOnlyBase(Of ServiceModelBulletinDetailInfo)

#Region " Business Methods "

        ''' <summary>
        ''' IsValid has no column behind it. Child_Fetch sets it to true for every row it loads.
        ''' </summary>
        Private Shared ReadOnly _IsValidProperty As PropertyInfo(Of Boolean) = _
        RegisterProperty(Of Boolean)(Function(c) c.IsValid)
        ''' <summary>
        ''' Gets a value indicating whether this
        ''' <see cref="ServiceModelBulletinDetailInfo"/> is valid
        ''' and represnts a complete and valid 
        ''' ServiceModelBulletinDetailInfo. 
        ''' </summary>
        ''' <value><c>true</c> if this instance is valid; otherwise, <c>false</c>.</value>
        Public ReadOnly Property IsValid() As Boolean
            Get
                Return GetProperty(_IsValidProperty)
            End Get
        End Property

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' Obtains a reference to this ServiceModelBulletinDetailInfo
        ''' object's unique Id.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        ''' <summary>
        ''' Obtains a reference to the Code.
        ''' </summary>
        Public ReadOnly Property Code() As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        ''' <summary>
        ''' Obtains a reference to the Description.
        ''' </summary>
        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
        ''' <summary>
        ''' Obtains a reference to the Active.
        ''' </summary>
        Public ReadOnly Property Active() As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
        End Property

        Private Shared ReadOnly _ActivationDateProperty As PropertyInfo(Of Nullable(Of DateTime)) = RegisterProperty(Of Nullable(Of DateTime))(Function(c) c.ActivationDate)
        ''' <summary>
        ''' Obtains a reference to the ActivationDate.
        ''' </summary>
        Public ReadOnly Property ActivationDate() As Nullable(Of DateTime)
            Get
                Return GetProperty(_ActivationDateProperty)
            End Get
        End Property

        Private Shared ReadOnly _RemarksProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Remarks)
        ''' <summary>
        ''' Obtains a reference to the Remarks.
        ''' </summary>
        Public ReadOnly Property Remarks() As String
            Get
                Return GetProperty(_RemarksProperty)
            End Get
        End Property

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Prevents direct creation of objects.
        ''' </summary>
        Private Sub New()
            ' prevent direct creation
        End Sub

        ''' <summary>
        ''' Factory method. Gets a <see cref="ServiceModelBulletinDetailInfo"/> 
        ''' object based on the given <paramref name="edr">DataReader</paramref>.
        ''' </summary>
        ''' <param name="edr">DataReader to use to hydrate object.</param>
        ''' <returns>A reference to the hydrated <see cref="ServiceModelBulletinDetailInfo"/>.</returns>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As ServiceModelBulletinDetailInfo
            ' Reads the reader's current row; the caller calls Read and keeps ownership of the
            ' reader.
            Return DataPortal.FetchChild(Of ServiceModelBulletinDetailInfo)(edr)
        End Function
#End Region

#Region " Child Data Access "

        ''' <summary>
        ''' Loads a <see cref="ServiceModelBulletinDetailInfo"/> object from a Data Reader.
        ''' </summary>
        ''' <param name="edr">DataReader to use to hydrate object.</param>
        Protected Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

                With edr
                    ' IsValid is only ever true together with the values loaded below.
                    LoadProperty(_IsValidProperty, True)
                    ' The Id comes from the ServiceModelBulletinId column.
                    LoadProperty(_IdProperty, .GetInteger("ServiceModelBulletinId"))
                    LoadProperty(_CodeProperty, .GetString("Code"))
                    LoadProperty(_DescriptionProperty, .GetString("Description"))
                    ' Active is read from the IsActive column.
                    LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                    ' The ActivationDate column may be null, which is why both the read and the
                    ' property are nullable.
                    LoadProperty(_ActivationDateProperty, .GetNullableDateTime("ActivationDate"))
                    LoadProperty(_RemarksProperty, .GetString("Remarks"))
                End With

        End Sub

#End Region

    End Class

End Namespace
