Imports Xunit

Public Class DatabaseTests
    <SkippableFact>
    Public Sub MigrationFillsEntryDTAndRaisesTheVersion()
        UseFreshCopy()
        Using ctx As New FootfallCounterEntities
            ' EntryTime carries 45 ms on top of 09:05:07, so the migrated EntryDT text must end in
            ' ".045" for the assertion below to hold.
            ctx.Entries.Add(New Entry With {.EntryTime = #12/16/2026 9:05:07 AM#.AddMilliseconds(45), .EntryDate = #12/16/2026#, .isDBSynced = 0})
            ctx.SaveChanges()
        End Using

        ' The checks follow construction with no further call, so the test relies on the
        ' constructor alone running the migration.
        Dim migrator As New DatabaseMigrator()

        Assert.Equal(1L, migrator.DBVersion)
        Using ctx As New FootfallCounterEntities
            Assert.Equal("2026-12-16 09:05:07.045", ctx.Database.SqlQuery(Of String)("SELECT EntryDT FROM Entries").Single())
        End Using
    End Sub

    <SkippableFact>
    Public Sub DailyCountTakesOnlyThatDaysEntries()
        UseFreshCopy()
        Using ctx As New FootfallCounterEntities
            ' Four times straddle both midnights, and only the middle two fall on 12/16, so the
            ' count for that day is 2.
            For Each time As Date In {#12/15/2026 11:59:59 PM#, #12/16/2026#, #12/16/2026 11:59:59 PM#, #12/17/2026#}
                ctx.Entries.Add(New Entry With {.EntryTime = time, .EntryDate = time, .isDBSynced = 0})
            Next
            ctx.SaveChanges()
        End Using

        ' The 2 PM time of day must not change which entries count, only the date.
        Assert.Equal(2, get_EntryCount(#12/16/2026 2:00:00 PM#))
    End Sub
End Class
