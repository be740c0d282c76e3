''' <summary>
''' A five-second timer polls the local store for entries not yet marked synced and passes them to a
''' background task, which copies each one into the reporting database unless a row with the same
''' time and location is already there. The isSyncing flag is shared by the timer callback and the
''' task, so a tick starts a run only when none is marked as running. The task raises the flag at
''' its start, and both the task's end and its continuation lower it. An entry whose copy throws is
''' logged and mailed through ExceptionHandler and left unmarked, so a later tick retries it.
''' Progress and errors go out through StatusChanged.
''' </summary>
Public Class DatabaseSyncEngine
    Private isSyncing As Boolean = False
    ''' <summary>
    ''' Raised from timer and task threads rather than the thread that built the engine, so handlers
    ''' that touch UI must marshal.
    ''' </summary>
    Public Event StatusChanged(status As String)
    Sub New()
        'sync timer
        Dim t As New System.Timers.Timer()
        AddHandler t.Elapsed, Sub()
                                  RaiseEvent StatusChanged("Checking DB Sync")
                                  Logger.Log.Debug("Checking DB Sync")
                                  If Not isSyncing Then
                                      Logger.Log.Debug("DB Not Syncing, Proceed")
                                      Dim ctx As New Footfall_Counter.FootfallCounterEntities()
                                      Logger.Log.Debug("Querying Synced Records")
                                      ' DetectedObject.Save writes 0, so new entries match; the
                                      ' query does not run here but each time SyncRecords counts
                                      ' or enumerates it.
                                      Dim qry = From tbl In ctx.Entries Where tbl.isDBSynced <> 1
                                      Logger.Log.Debug("Syncing Records")
                                      SyncRecords(qry, ctx)

                                  End If

                              End Sub
        ' AutoReset is left at its default, so this fires every 5000 ms until the process ends.
        t.Interval = 5000
        t.Start()
        RaiseEvent StatusChanged("DB Sync Engine Initialised")
    End Sub

    ''' <summary>
    ''' Returns at once while the work runs on a task; ctx must be the context that produced qry,
    ''' because the flags set on items are saved through ctx.
    ''' </summary>
    Sub SyncRecords(ByVal qry As IQueryable(Of Entry), ByVal ctx As FootfallCounterEntities)
        Dim SyncTask As New Task(Sub()
                                     Logger.Log.Debug("Setting Syncing to True")
                                     Me.isSyncing = True

                                     If qry.Count > 0 Then
                                         Logger.Log.Info(qry.Count & "records to sync")
                                         RaiseEvent StatusChanged("Preparing to Sync " & qry.Count & " items.")
                                     End If
                                     Dim iter As Integer = 0
                                     For Each item In qry
                                         Logger.Log.Debug("Begin Sync")
                                         iter = iter + 1
                                         ' qry.Count runs a fresh count query on each pass; with
                                         ' three pending entries this reports 1/3, 2/3, 3/3.
                                         RaiseEvent StatusChanged("syncing " & iter & "/" & qry.Count)
                                         Dim reportingCtx As New TorbeVioEntities(My.Application.TorbeVioConnString)
                                         Logger.Log.Debug("Querying Database")
                                         Dim locationID As Long = CLng(My.Settings.Location)
                                         ' The duplicate check compares item.EntryTime and the
                                         ' configured location against rows already in the
                                         ' reporting database.
                                         Dim existing = From tbl In reportingCtx.ru_Metric_PeopleCounter Where tbl.EntryTime = item.EntryTime And tbl.LocationID = locationID
                                         Try
                                             Logger.Log.Debug("Checking if Exists")
                                             ' A match skips the insert but still marks the entry
                                             ' synced, so a rerun after a partial failure adds no
                                             ' second copy.
                                             If existing.Count = 0 Then
                                                 Logger.Log.Debug("Does Not Exist, Sync " & item.EntryTime)
                                                 Dim newRec As New ru_Metric_PeopleCounter()
                                                 With newRec
                                                     .LocationID = My.Settings.Location
                                                     Dim entryDate As DateTime = item.EntryDate
                                                     Dim entryTime As DateTime = item.EntryTime
                                                     ' Year, month and day come from EntryDate, and hour
                                                     ' through millisecond come from EntryTime; a null
                                                     ' EntryDate throws at the line above and lands in
                                                     ' the catch.
                                                     Dim adjustedDate As New DateTime(entryDate.Year, entryDate.Month, entryDate.Day, entryTime.Hour, entryTime.Minute, entryTime.Second, entryTime.Millisecond)
                                                     .EntryTime = adjustedDate
                                                 End With
                                                 Logger.Log.Debug("Created record for insertion")
                                                 reportingCtx.ru_Metric_PeopleCounter.Add(newRec)
                                                 Logger.Log.Debug("Saving to database")
                                                 reportingCtx.SaveChanges()
                                             End If
                                             Logger.Log.Debug("Setting item as synced")
                                             ' This only changes the tracked entity; nothing is
                                             ' stored until ctx.SaveChanges after the loop.
                                             item.isDBSynced = 1

                                         Catch ex As Exception
                                             Dim exh As New ExceptionHandler(ex)
                                             RaiseEvent StatusChanged("Error syncing-" & ex.Message)
                                         End Try
                                     Next
                                     Logger.Log.Debug("Update record to synced.")
                                     ' One save persists every mark from this run; if it fails, no
                                     ' mark from the run is kept and the continuation reports the
                                     ' error.
                                     ctx.SaveChanges()
                                     Me.isSyncing = False
                                     RaiseEvent StatusChanged("In Sync")

                                 End Sub)
        SyncTask.Start()
        ' A failure outside the per-entry catch, such as the local count or the final save, still
        ' ends the run, so the next tick syncs again.
        SyncTask.ContinueWith(Sub(ended)
                                  ' A faulted task wraps its error in an AggregateException, so
                                  ' the inner exception is the one reported.
                                  If ended.IsFaulted Then
                                      Dim exh As New ExceptionHandler(ended.Exception.InnerException)
                                      RaiseEvent StatusChanged("Error syncing-" & ended.Exception.InnerException.Message)
                                  End If
                                  Me.isSyncing = False
                              End Sub)

    End Sub


    ''' <summary>
    ''' Groups local entries by EntryTime and deletes only the first row of each group per call, so
    ''' a group of three keeps two.
    ''' </summary>
    Private Sub RemoveDuplicates()
        Try
            Dim ctx As New FootfallCounterEntities()

            Dim duplicates = From tbl In ctx.Entries
                             Group tbl By tbl.EntryTime Into dat = Group
                             Select EntryTime, Count = dat.Count
                             Where Count > 1 Order By EntryTime

            For Each item In duplicates
                If item.Count > 1 Then
                    Logger.Log.Info("Duplicate time -" & item.EntryTime)
                    Dim removeCtx As New FootfallCounterEntities()
                    Dim removeList = From tbl In removeCtx.Entries Where tbl.EntryTime = item.EntryTime
                    Logger.Log.Info("Removing Duplicate Record ID:" & removeList.First.EntryID)
                    removeCtx.Entries.Remove(removeList.First)
                    removeCtx.SaveChanges()

                End If

            Next
        Catch ex As Exception
            RaiseEvent StatusChanged("Error syncing-" & ex.Message)
            Dim exh As New ExceptionHandler(ex)

        End Try
    End Sub
End Class
