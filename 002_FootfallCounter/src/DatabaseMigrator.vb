Public Class DatabaseMigrator

    Public Sub New()
        MigrateDatabase()
    End Sub

    ''' <summary>
    ''' Each command uses its own context and commits on its own.
    ''' </summary>
    Private Sub ExecuteCommand(command As String)
        Using ctx As New FootfallCounterEntities
            ctx.Database.ExecuteSqlCommand(command, New Object)
        End Using
    End Sub

    Public Property DBVersion
        Get
            Dim versionList As List(Of Long)
            Using ctx As New FootfallCounterEntities
                versionList = ctx.Database.SqlQuery(Of Long)("PRAGMA user_version").ToList
                Return versionList.FirstOrDefault
            End Using
        End Get
        Set(value)
            ExecuteCommand("PRAGMA user_version =" & value)
        End Set
    End Property
    ''' <summary>
    ''' Each Case upgrades exactly one version and then raises DBVersion. A new step needs its own
    ''' Case and a higher bound in the check below.
    ''' </summary>
    Private Sub MigrateDatabase()

        ' Migrate the database one step at a time.

        Select Case DBVersion
            Case 0
                ' V0 to V1 : create a new column which can be used to store the entry's date.
                ExecuteCommand("ALTER TABLE Entries ADD COLUMN 'EntryDT' VARCHAR(24)")

                ' Iterate through each record and update the new column with values which can be used for comparison
                ' with the camera name and other filters.
                Using ctx As New FootfallCounterEntities
                    ' Every row needs an EntryDate, because reading Value on a missing one throws.
                    For Each oEntry In ctx.Database.SqlQuery(Of Entry)("Select * from Entries").ToList
                        ' The zero-padded date and time fields are fixed width, so text comparison
                        ' follows time order.
                        Dim strSQLCommand As String = "UPDATE Entries Set EntryDT='" & oEntry.EntryDate.Value.Year.ToString("0000") _
                            & "-" & oEntry.EntryDate.Value.Month.ToString("00") _
                            & "-" & oEntry.EntryDate.Value.Day.ToString("00") _
                             & " " & oEntry.EntryTime.Hour.ToString("00") _
                            & ":" & oEntry.EntryTime.Minute.ToString("00") _
                            & ":" & oEntry.EntryTime.Second.ToString("00") _
                            & "." & oEntry.EntryTime.Millisecond.ToString("000") _
                           & "' WHERE EntryID=" & oEntry.EntryID
                        ExecuteCommand(strSQLCommand)
                    Next
                End Using

                ' Set only after the column and every row are done.
                DBVersion = 1
        End Select

        ' Migrate to the next version.
        If DBVersion < 1 Then MigrateDatabase()

    End Sub


End Class
