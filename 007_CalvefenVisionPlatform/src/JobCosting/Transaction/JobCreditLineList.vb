' Holds the lines of a JobCredit as a CSLA child list, either created empty through the data
' portal or filled from a data reader. The fetch reads every remaining row and adds one line per
' row.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace JobCosting.Transaction

    <Serializable>
    Public NotInheritable Class JobCreditLineList
        Inherits CalvefenBusinessListBase(Of JobCreditLineList, JobCreditLine)

        Public Shadows ReadOnly Property RootParent As JobCredit
            Get
                Return CType(Me.Parent, JobCredit)
            End Get
        End Property

        Friend Function ContainsDeleted() As Boolean
            ' True only if a removed line had already been saved, so new lines that were deleted
            ' before saving don't count.
            Return Me.DeletedList.Any(Function(obj) Not obj.IsNew)
        End Function

#Region " Factory Methods "

        Private Sub New()
        End Sub

        Friend Shared Function NewList(ByVal invoice As JobCredit) As JobCreditLineList
            Return DataPortal.CreateChild(Of JobCreditLineList)(invoice)
        End Function

        Friend Shared Function GetList(ByVal edr As ExtendedSafeDataReader) As JobCreditLineList
            Return DataPortal.FetchChild(Of JobCreditLineList)(edr)
        End Function

        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            ' Events are turned off during the bulk load so that no notification fires for each
            ' added row.
            Me.RaiseListChangedEvents = False

            While edr.Read()
                Me.Add(JobCreditLine.GetObject(edr))
            End While

            Me.RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

End Namespace
