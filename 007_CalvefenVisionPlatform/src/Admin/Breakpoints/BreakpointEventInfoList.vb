' Loads every row of the breakpoint event table into a read-only list of event entries and runs
' bulk operations over them. Fetch fills the list once. Callers can then give every entry an
' assembly, narrow the included set by file name, pull out the code to compile, and install or
' uninstall entries. Include is the shared flag: MarkNotIncluded can only clear it, and
' GetCodeToBuild, Install and UnInstall act only on entries where it is set.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Admin.Breakpoints

    <Serializable()> _
    Public NotInheritable Class BreakpointEventInfoList
        Inherits CalvefenReadOnlyListBase(Of BreakpointEventInfoList, BreakpointEventInfo)

#Region " Properties "

        Public Function GetCodeToBuild() As Dictionary(Of String, String)
            ' Keys are event file names, so two qualifying entries with the same EventFileName
            ' make ToDictionary throw. Entries that are excluded, inactive or have no code are
            ' left out, and an empty list gives an empty dictionary.
            Return (From obj In Me Where obj.Include AndAlso obj.Active AndAlso obj.HasCode Select obj).ToDictionary(Function(obj) obj.EventFileName, Function(obj) obj.Code)
        End Function

        Public Sub MarkNotIncluded(Files As IEnumerable(Of String))
            RaiseListChangedEvents = False

            ' Only entries that are currently included are visited, and each one keeps Include
            ' only if its file name is not in Files, so an entry already excluded is never
            ' re-included.
            Call (From obj In Me Where obj.Include).ToList.ForEach(Sub(obj) obj.Include = Not Files.Contains(obj.EventFileName))

            RaiseListChangedEvents = True

        End Sub

        Public Sub Install()
            ' ToList takes a snapshot of the included entries before any Install runs, so Include
            ' changes made during installation do not change which entries are processed.
            Call (From obj In Me Where obj.Include).ToList.ForEach(Sub(obj) obj.Install())
        End Sub

        Public Sub UnInstall()
            Call (From obj In Me Where obj.Include).ToList.ForEach(Sub(obj) obj.UnInstall())
        End Sub

        Public Sub SetBreakpointAssembly(BreakpointAssembly As Reflection.Assembly)
            ' Every entry gets the same assembly, whatever its Include flag.
            Me.ToList.ForEach(Sub(obj) obj.BreakpointAssembly = BreakpointAssembly)
        End Sub

#End Region

#Region " Synchronised "

        Private Sub New()
            ' Prevent direct creation of objects
        End Sub

        ''' <summary>
        ''' The list is unlocked and notifications are paused while rows are added, then both are
        ''' restored; an empty table leaves an empty read-only list.
        ''' </summary>
        Private Sub DataPortal_Fetch()

            IsReadOnly = False

            RaiseListChangedEvents = False

            Using context = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using command = context.Connection.CreateCommand

                    command.CommandType = CommandType.Text
                    command.CommandText = String.Format("SELECT * FROM {0}", "[admin].[BreakpointEvent]")
                    Using reader As New ExtendedSafeDataReader(command.ExecuteReader)

                        While reader.Read()

                            Me.Add(BreakpointEventInfo.GetObject(reader))

                        End While

                    End Using

                End Using

            End Using

            IsReadOnly = True

            RaiseListChangedEvents = True

        End Sub


#End Region

    End Class

End Namespace
