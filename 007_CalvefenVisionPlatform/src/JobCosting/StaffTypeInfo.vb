' Holds one staff type as a read-only object with id, code, description and active flag. A parent
' list creates it through GetObject, which routes the reader's current row through the data portal
' child fetch into Child_Fetch. The values are copied from the columns StaffTypeId, Code,
' Description and IsActive.
Imports System.ComponentModel
Imports Csla

Namespace JobCosting

    <Serializable()> _
    Public NotInheritable Class StaffTypeInfo
        Inherits Core.CalvefenReadOnlyBase(Of StaffTypeInfo)

#Region " Business Methods "

        Private _Id As Integer
        Public Overloads Overrides ReadOnly Property Id() As Integer
            Get
                Return _Id
            End Get
        End Property

        Private _Code As String
        Public ReadOnly Property Code() As String
            Get
                Return _Code
            End Get
        End Property

        Private _Description As String
        Public ReadOnly Property Description() As String
            Get
                Return _Description
            End Get
        End Property

        Private _Active As Boolean
        Public ReadOnly Property Active() As Boolean
            Get
                Return _Active
            End Get
        End Property

#End Region

#Region " Constructors "

        Private Sub New()
            MyBase.New()
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Reads only the reader's current row. The caller advances the reader and must have called
        ''' Read first.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As Core.Data.ExtendedSafeDataReader) As StaffTypeInfo

            Return DataPortal.FetchChild(Of StaffTypeInfo)(dr)

        End Function

        Private Overloads Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader)

            With edr
                _Id = .GetInteger("StaffTypeId")
                _Code = .GetString("Code")
                _Description = .GetString("Description")
                ' The IsActive column is exposed as Active.
                _Active = .GetBoolean("IsActive")

            End With

        End Sub

#End Region

    End Class

End Namespace
