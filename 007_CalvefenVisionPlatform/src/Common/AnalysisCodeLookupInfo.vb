' Holds a read-only snapshot of one analysis code row: its id, code and description, plus four
' flags saying whether the code is active for customers, suppliers, accounts and fixed assets. The
' Friend GetObject factory passes a data reader to the CSLA data portal as a child fetch. The
' portal builds the instance through the private constructor and then runs Child_Fetch, which
' copies the reader's current row into the private fields. No property has a setter, so values
' change only by fetching again.
Imports System.Linq.Expressions
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Common

    ''' <summary>
    ''' Readonly lookup object containing core fields for a analysis code.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class AnalysisCodeLookupInfo
        Inherits CalvefenReadOnlyBase(Of AnalysisCodeLookupInfo)
        Implements ILookupInfo

#Region "Business Properties and Methods"

        Private _Id As Integer
        ''' <summary>
        ''' Overrides the base class Id and also implements ILookupInfo.Id, so one stored value
        ''' serves both.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer Implements ILookupInfo.Id
            Get
                Return _Id
            End Get
        End Property

        Private _Code As String
        Public ReadOnly Property Code() As String Implements ILookupInfo.Code
            Get
                Return _Code
            End Get
        End Property

        Private _Description As String
        Public ReadOnly Property Description() As String Implements ILookupInfo.Description
            Get
                Return _Description
            End Get
        End Property

        Public ReadOnly Property CustomersActive() As Boolean
            Get
                Return _CustomersActive
            End Get
        End Property
        Private _CustomersActive As Boolean

        Public ReadOnly Property SuppliersActive() As Boolean
            Get
                Return _SuppliersActive
            End Get
        End Property
        Private _SuppliersActive As Boolean

        Public ReadOnly Property AccountsActive() As Boolean
            Get
                Return _AccountsActive
            End Get
        End Property
        Private _AccountsActive As Boolean

        Public ReadOnly Property FixedAssetsActive() As Boolean
            Get
                Return _FixedAssetsActive
            End Get
        End Property
        Private _FixedAssetsActive As Boolean

#End Region ' Business Properties and Methods

#Region " Factory "

        ''' <summary>
        ''' Private so that callers outside the class go through GetObject, while the data portal
        ''' can still create the instance.
        ''' </summary>
        Private Sub New()

        End Sub

        ''' <summary>
        ''' Never calls Read on the reader, so the reader must already sit on the wanted row, and
        ''' each call yields a new instance.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As AnalysisCodeLookupInfo

            Return DataPortal.FetchChild(Of AnalysisCodeLookupInfo)(dr)

        End Function

#End Region ' Factory

#Region "Data Access"

        ''' <summary>
        '''   Loads the <see cref="AnalysisCodeLookupInfo"/> instance with the current
        '''   values of the given datareader.
        ''' </summary>
        ''' <param name="dr">Datareader providing values to load.</param>
        Private Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)
            With dr
                ' The source column is AnalysisCodeId, not Id, unlike the other six columns, whose
                ' names match their properties.
                Me._Id = .GetInteger("AnalysisCodeId")
                Me._Code = .GetString("Code")
                Me._Description = .GetString("Description")
                Me._CustomersActive = .GetBoolean("CustomersActive")
                Me._SuppliersActive = .GetBoolean("SuppliersActive")
                Me._AccountsActive = .GetBoolean("AccountsActive")
                Me._FixedAssetsActive = .GetBoolean("FixedAssetsActive")
            End With
        End Sub

#End Region ' Data Access

    End Class

End Namespace
