' Loads fixed asset groups into a read-only list of FixedAssetGroupLookupInfo, either all of them
' or only those modified on or after a given date. The query and loading steps mirror the summary
' list. The list also carries a cache repository keyed "FixedAssetGroup", which it exposes to the
' base class through CacheProperities.
Imports System.ComponentModel.DataAnnotations
Imports Csla
Imports Csla.Rules
Imports Csla.Rules.CommonRules
Imports Calvefen.Vision.Platform.Core.Controls
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Extensions
Imports Calvefen.Vision.Platform.Core.Resources
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Calvefen.Vision.Platform.FixedAssets
Imports Calvefen.Vision.Platform.Core

Namespace FixedAssets

<Serializable()> _
Public NotInheritable Class FixedAssetGroupLookupInfoList : Inherits CalvefenReadOnlyListBase(Of FixedAssetGroupLookupInfoList, FixedAssetGroupLookupInfo)

#Region " Business Properties and Methods "

    ''' <summary>
    ''' Created in the constructor, so every instance, including one made by the data portal, has a
    ''' repository before any fetch runs.
    ''' </summary>
    Private _CacheProperties As Core.Cache.CacheRepository
    ''' <summary>
    ''' Overrides the base member under its name exactly as declared; renaming it here would break
    ''' the override.
    ''' </summary>
    Friend Overrides ReadOnly Property CacheProperities As Core.Cache.CacheRepository
        Get
            Return _CacheProperties
        End Get
    End Property

#End Region

#Region " Factory Methods "

    Private Sub New()
        ' Key "FixedAssetGroup"; the second argument is passed as Nothing.
        _CacheProperties = New Core.Cache.CacheRepository("FixedAssetGroup", Nothing)
    End Sub

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Nothing as the criterion means no date filter, so every group row is loaded.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch()
        DataPortal_Fetch(New SingleCriteria(Of FixedAssetGroupLookupInfoList, Date?)(Nothing))
    End Sub

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of FixedAssetGroupLookupInfoList, Date?))
        ' Unlocks the list so Add is allowed, and silences ListChanged so no event fires for each
        ' item.
        IsReadOnly = False
        RaiseListChangedEvents = False

        Using Ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

            Using cmd As SqlCommand = Ctx.Connection.CreateCommand

                cmd.CommandType = CommandType.Text
                cmd.CommandText = String.Format( _
                                     "SELECT * " & vbNewLine & _
                                     "                              FROM {0}", _
                                    "[fa].[FixedAssetGroup]")

                ' For example, a date criterion produces "... FROM [fa].[FixedAssetGroup] WHERE
                ' LastModifiedOn >= @LastRetrievalDate", which returns only groups changed at or
                ' after that moment.
                If criteria.Value.HasValue Then

                    cmd.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                    cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)

                End If

                Using drMain As New ExtendedSafeDataReader(cmd.ExecuteReader)
                    With drMain
                        ' Adds one lookup item per row, each copied from the reader's current row.
                        While .Read
                            Me.Add( _
                                FixedAssetGroupLookupInfo.GetObject(drMain) _
                               )
                        End While
                    End With
                End Using

            End Using

        End Using

        ' Locks the list and turns notifications back on after the load.
        IsReadOnly = True
        RaiseListChangedEvents = True

    End Sub

#End Region

End Class

End Namespace
