' Holds one read-only element of a bank file layout: a value, its format string, its sort order,
' level, alignment, length, value separator and line ending. A parent in the same assembly passes
' a data reader already positioned on a row to GetObject. GetObject hands the reader to the CSLA
' data portal as a child fetch, which calls Child_Fetch. Child_Fetch copies that row's columns
' into the registered properties. Nothing can change afterwards, since every property is get-only.
Option Strict On
Option Explicit On

Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Cashbook.Reference

    <Serializable()>
    Public Class BankLayoutInfo
        Inherits CalvefenReadOnlyBase(Of BankLayoutInfo)

#Region " Business Properties & Methods "

        ''' <summary>
        ''' Every instance reports Id 0, so layout elements cannot be told apart by Id; only their
        ''' loaded field values distinguish them.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return 0
            End Get
        End Property

        Private Shared ReadOnly _ValueProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Value)
        Public ReadOnly Property Value As String
            Get
                Return GetProperty(Of String)(_ValueProperty)
            End Get
        End Property

        Private Shared ReadOnly _FormatStringProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.FormatString)
        Public ReadOnly Property FormatString As String
            Get
                Return GetProperty(Of String)(_FormatStringProperty)
            End Get
        End Property

        ''' <summary>
        ''' Filled from the "SortOrder" column, not from a column named Order.
        ''' </summary>
        Private Shared ReadOnly _OrderProperty As Csla.PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Order)
        Public ReadOnly Property Order() As Integer
            Get
                Return GetProperty(Of Integer)(_OrderProperty)
            End Get
        End Property

        Private Shared ReadOnly _LevelProperty As Csla.PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Level)
        Public ReadOnly Property Level As Integer
            Get
                Return GetProperty(Of Integer)(_LevelProperty)
            End Get
        End Property

        Private Shared ReadOnly _AlignmentProperty As Csla.PropertyInfo(Of Core.Enumerations.BankAlignment) = RegisterProperty(Of Core.Enumerations.BankAlignment)(Function(c) c.Alignment)
        Public ReadOnly Property Alignment As Core.Enumerations.BankAlignment
            Get
                Return GetProperty(_AlignmentProperty)
            End Get
        End Property

        Private Shared ReadOnly _LengthProperty As Csla.PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Length)
        Public ReadOnly Property Length() As Integer
            Get
                Return GetProperty(_LengthProperty)
            End Get
        End Property

        ''' <summary>
        ''' The field name and the "FileDelimter" column keep that spelling, while the public
        ''' property is ValueSeparator, so a search for one name will not find the others.
        ''' </summary>
        Private Shared ReadOnly _FileDelimterProperty As Csla.PropertyInfo(Of Core.Enumerations.BankValueSeparator) = RegisterProperty(Of Core.Enumerations.BankValueSeparator)(Function(c) c.ValueSeparator)
        Public ReadOnly Property ValueSeparator() As Core.Enumerations.BankValueSeparator
            Get
                Return GetProperty(_FileDelimterProperty)
            End Get
        End Property

        Private Shared ReadOnly _EndOfLineProperty As Csla.PropertyInfo(Of Core.Enumerations.EndOfLineCharacter) = RegisterProperty(Of Core.Enumerations.EndOfLineCharacter)(Function(c) c.EndOfLine)
        Public ReadOnly Property EndOfLine() As Core.Enumerations.EndOfLineCharacter
            Get
                Return GetProperty(_EndOfLineProperty)
            End Get
        End Property

        ''' <summary>
        ''' Private, so instances come only from GetObject through the data portal.
        ''' </summary>
        Private Sub New()

        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Friend, so only code in this assembly can build instances. The reader must already be on
        ''' the wanted row, because Child_Fetch reads the current record and never advances it.
        ''' </summary>
        Friend Shared Function GetObject(edr As ExtendedSafeDataReader) As BankLayoutInfo
            Return DataPortal.FetchChild(Of BankLayoutInfo)(edr)
        End Function

        ''' <summary>
        ''' LoadProperty writes values without authorization checks, validation rules or dirty
        ''' tracking, which suits a read-only object. The source column names differ from several
        ''' property names, for example EndOfLineCharacter feeds EndOfLine, so a schema rename must
        ''' be matched here.
        ''' </summary>
        Private Sub Child_Fetch(edr As ExtendedSafeDataReader)
            With edr

                LoadProperty(_LevelProperty, .GetInteger("Level"))
                LoadProperty(_LengthProperty, .GetInteger("Length"))
                LoadProperty(_FileDelimterProperty, .GetEnum(Of Core.Enumerations.BankValueSeparator)("FileDelimter"))
                LoadProperty(_EndOfLineProperty, .GetEnum(Of Core.Enumerations.EndOfLineCharacter)("EndOfLineCharacter"))
                LoadProperty(_ValueProperty, .GetString("Value"))
                LoadProperty(_OrderProperty, .GetInteger("SortOrder"))
                LoadProperty(_AlignmentProperty, .GetEnum(Of Core.Enumerations.BankAlignment)("Alignment"))
                LoadProperty(_FormatStringProperty, .GetString("FormatString"))
            End With
        End Sub

#End Region

    End Class

End Namespace
