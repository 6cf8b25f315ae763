Imports System.Threading

Partial Class GameImporter_Ships

#Region "Station updater"

    ''' <summary>
    ''' Stations handed over by the readers (StationUpdaterPoolAdd) that the station updater has not
    ''' taken yet. Guarded by mStationsPoolLock.
    ''' </summary>
    Private mStationsPool As Queue(Of xml_node)
    ''' <summary>
    ''' The running station updater; the import waits for it before the stations are used.
    ''' </summary>
    Private mStationsUpdater As Task

    ''' <summary>
    ''' Starts the station updater on a task of its own, beside the readers. It updates each station
    ''' handed over by StationUpdaterPoolAdd as the single-thread read does, and ends once it has
    ''' updated mStationsUpdaterCount stations. That count stays -1 until reading has finished and
    ''' the number of stations read is copied into it.
    ''' </summary>
    Private Sub StationUpdaterStart()
        SyncLock mStationsPoolLock
            mStationsPool = New Queue(Of xml_node)
            mStationsUpdaterCount = -1
        End SyncLock
        mStationsUpdater = Task.Run(Sub() StationUpdater())
    End Sub

    ''' <summary>
    ''' Hands a station that has been read over to the station updater.
    ''' </summary>
    Private Sub StationUpdaterPoolAdd(station As xml_node)
        SyncLock mStationsPoolLock
            mStationsPool.Enqueue(station)
        End SyncLock
    End Sub

    Private Sub StationUpdater()
        Dim updated As Integer = 0
        Do
            Dim station As xml_node = Nothing
            SyncLock mStationsPoolLock
                If mStationsPool.Count <> 0 Then
                    station = mStationsPool.Dequeue()
                ElseIf mStationsUpdaterCount >= 0 AndAlso updated >= mStationsUpdaterCount Then
                    Exit Do
                End If
            End SyncLock
            If station Is Nothing Then
                Thread.Sleep(10)
            Else
                module_Station.StationUpdate(station, False, True, True)
                updated += 1
            End If
        Loop
    End Sub

#End Region

End Class
