Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports System.ComponentModel.DataAnnotations
Imports Calvefen.Vision.Platform.Core

Namespace Import
    ''' <summary>
    ''' A list of JobImport rows; all of its behaviour comes from the base list.
    ''' </summary>
    <Serializable()>
    Public Class JobImportList
        Inherits CalvefenBusinessListBase(Of JobImportList, JobImport)


    End Class

End Namespace
