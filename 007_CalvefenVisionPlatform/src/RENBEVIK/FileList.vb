' Builds a File list from every file in the configured import input folder that passes
' RENBEVIKHelper.IsImportFile, reading the business date and store from each file's XML.
Imports System.IO
Imports Csla

Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Extensions

Namespace RENBEVIK

    <Serializable()> _
    Public NotInheritable Class FileList
        Inherits CalvefenBusinessListBase(Of FileList, File)


#Region " Constructors "

        Private Sub New()
            ' prevent direct creation
            MyBase.New()
        End Sub

#End Region


#Region " Fetch "

        Friend Shared Function GetList() As FileList
            Return DataPortal.FetchChild(Of FileList)()
        End Function


        Private Sub Child_Fetch()
            ' List change events are suspended while the loop adds items and turned back on
            ' afterwards.
            RaiseListChangedEvents = False

            For Each importFile In Directory.EnumerateFiles(DefaultInfo.GetCachedObject.ImportInputPath).Where(AddressOf RENBEVIKHelper.IsImportFile)
                Dim doc = XDocument.Load(importFile)
                ' Converts the file's DATE_FORMAT attribute into a .NET pattern, e.g. "CCYYMMDD"
                ' becomes "ccyymmdd", then "yyyymmdd", then "yyyyMMdd".
                Dim dateFormat = doc.<HOFILE>?.@DATE_FORMAT?.Trim.ToLower.Replace("c", "y").Replace("m", "M")
                ' Only the first HEADER element is read; BUSINESS_DATE and STORE come from its
                ' attributes.
                Dim header = doc.<HOFILE>?.<HEADER>?.First
                Call MyBase.Add(File.NewObject(importFile, Date.ParseExact(header.@BUSINESS_DATE, dateFormat, Nothing), header.@STORE))
            Next

            RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

End Namespace
