Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace FixedAssets
''' -----------------------------------------------------------------------------
''' Project	 : Platform
''' Class	 : InsuranceLookupInfo
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' <see cref="Insurance" /> description.
''' </summary>
''' <remarks>
''' </remarks>
''' -----------------------------------------------------------------------------
<Serializable()>
Public NotInheritable Class InsuranceLookupInfo
    Inherits CalvefenReadOnlyBase(Of InsuranceLookupInfo)
    Implements IWebLookupInfo

#Region " Business Methods "

    ''' <summary>
    ''' Lookup form of a policy. Only Id, Code and Description belong to IWebLookupInfo; Active is
    ''' extra and outside that interface.
    ''' </summary>
    Private _Id As Integer
    Public Overrides ReadOnly Property Id() As Integer Implements IWebLookupInfo.Id
        Get
            Return _Id
        End Get
    End Property

    Private _Code As String
    Public ReadOnly Property Code() As String Implements IWebLookupInfo.Code
        Get
            Return _Code
        End Get
    End Property

    Private _Description As String
    Public ReadOnly Property Description() As String Implements IWebLookupInfo.Description
        Get
            Return _Description
        End Get
    End Property

    Private _Active As Boolean
    Public ReadOnly Property Active() As Boolean Implements IWebLookupInfo.Active
        Get
            Return _Active
        End Get
    End Property

#End Region

#Region " Factory Methods "

    Private Sub New()
        ' require use of factory methods
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Loads a <see cref="InsuranceLookupInfo" /> object from the database, based on given criteria.
    ''' </summary>
    ''' <param name="dr">The data reader.</param>
    ''' <returns>A reference to the fetched <see cref="InsuranceLookupInfo" /> object.</returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As InsuranceLookupInfo

        ' The reader must already be on a row. One call builds one item and does not advance the
        ' reader.
        Return DataPortal.FetchChild(Of InsuranceLookupInfo)(dr)

    End Function

#End Region

#Region " Data Access "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Loads a <see cref="InsuranceLookupInfo" /> object from the database, based on given criteria.
    ''' </summary>
    ''' <param name="edr">The data reader.</param>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

        ' Only these four columns are read, even though the list selects every column of
        ' [fa].[Insurance].
        With edr
            _Id = .GetInteger("InsuranceId")
            _Code = .GetString("Code")
            _Description = .GetString("Description")
            _Active = .GetBoolean("IsActive")
        End With

    End Sub

#End Region

End Class
End Namespace
