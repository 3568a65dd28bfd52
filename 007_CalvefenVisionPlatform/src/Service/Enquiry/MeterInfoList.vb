' Loads a read-only list of meter records for one object through the CSLA data portal. GetList
' wraps the object id and meter type in the private criteria class, and DataPortal_Fetch uses the
' meter type to pick both the stored procedure and its parameter name before turning each reader
' row into a MeterInfo. The list is unlocked and its change events muted only while rows are
' added, then locked again.
Imports Csla
Imports Calvefen.Vision.Platform.Core

Namespace Service.Enquiry

    <Serializable>
    Public Class MeterInfoList
        Inherits CalvefenReadOnlyListBase(Of MeterInfoList, MeterInfo)


        Private Sub New()

        End Sub


        ''' <summary>
        ''' Friend, so only code in this assembly can request a list; the data portal routes the
        ''' criteria to the DataPortal_Fetch overload that accepts MeterInfoListCriteria.
        ''' </summary>
        Friend Shared Function GetList(ObjectId As Integer, MeterType As MeterTypes) As MeterInfoList
            Return DataPortal.Fetch(Of MeterInfoList)(New MeterInfoListCriteria(ObjectId, MeterType))
        End Function

        Private Sub DataPortal_Fetch(criteria As MeterInfoListCriteria)
            ' Add is refused while the list is read-only, and muting events keeps bound views from
            ' reacting once per row.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using Ctx = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd = Ctx.Connection.CreateCommand()

                    cmd.CommandType = System.Data.CommandType.StoredProcedure

                    ' ServiceItem reads by service item id and ServiceModel by service model id;
                    ' the same ObjectId fills whichever parameter applies.
                    If criteria.MeterType = MeterTypes.ServiceItem Then
                        cmd.CommandText = "[sv].[getServiceItemMeterList]"

                        cmd.Parameters.AddWithValue("@ServiceItemId", criteria.ObjectId)
                    ElseIf criteria.MeterType = MeterTypes.ServiceModel Then
                        cmd.CommandText = "[sv].[getServiceModelMeterList]"

                        cmd.Parameters.AddWithValue("@ServiceModelId", criteria.ObjectId)
                    End If


                    Using edr = New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)

                        Do While edr.Read
                            ' The meter type is passed on so each item is built for the same
                            ' source the procedure was chosen for.
                            Me.Add(MeterInfo.GetObject(edr, criteria.MeterType))
                        Loop

                    End Using

                End Using
            End Using

            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub


        ''' <summary>
        ''' Serializable because it travels through the data portal; it carries the two values fixed
        ''' at construction.
        ''' </summary>
        <Serializable>
        Private Class MeterInfoListCriteria
            Inherits CriteriaBase


            Private _ObjectId As Integer

            Public ReadOnly Property ObjectId() As Integer
                Get
                    Return _ObjectId
                End Get
            End Property


            Private _MeterType As MeterTypes

            Public ReadOnly Property MeterType() As MeterTypes
                Get
                    Return _MeterType
                End Get
            End Property


            Public Sub New(ObjectId As Integer, MeterType As MeterTypes)
                _ObjectId = ObjectId
                _MeterType = MeterType
            End Sub


        End Class

    End Class

End Namespace
