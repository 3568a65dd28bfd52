' Holds one batch number, exposed only as Id and never changed after loading. An instance is built
' in one of two ways. The CSLA child data portal can fill it from the "BatchNo" column of the
' current reader row. NewObject can also set it straight from an integer, which
' BatchNumberInfoList does with 0 when its query returns no rows.
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla
Imports System.Data.SqlClient

Namespace Inventory.Transaction


    ''' <remarks>Readonly at present </remarks>
    <Serializable()> _
     Public Class BatchNumberInfo
        Inherits Core.CalvefenReadOnlyBase(Of BatchNumberInfo)

#Region " Properties, Methods & Events "

        Private _id As Integer
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return _id
            End Get
        End Property



#End Region

#Region " Factory Methods "

        Private Sub New()

        End Sub


        ''' <summary>
        ''' Used only by NewObject, so the data portal is bypassed and no Child_Fetch runs for these
        ''' instances.
        ''' </summary>
        Private Sub New(ByVal startBatchNo As Integer)
            _id = startBatchNo
        End Sub

#If Not Silverlight Then 

        '-Csla-Created-New-Method-------------------------------------------------
        Friend Shared Function NewObject(ByVal startBatchNo As Integer) As BatchNumberInfo

            Return New BatchNumberInfo(startBatchNo)

        End Function


        ''' <summary>
        ''' Factory Method to fetch object from database.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As BatchNumberInfo

            Return DataPortal.FetchChild(Of BatchNumberInfo)(dr)

        End Function

        '-Csla-Created-Fetch-Method-----------------------------------------------
        Private Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)

            With dr
                ' Reads the current row only; the caller must already have called Read on the
                ' reader.
                _id = .GetInteger("BatchNo")

            End With

        End Sub

        ''' <summary>
        ''' The data portal would pick this overload for an Integer argument.
        ''' </summary>
        Private Sub Child_Fetch(ByVal startBatchNo As Integer)
            _id = startBatchNo
        End Sub

#End If

#End Region

    End Class
End Namespace
