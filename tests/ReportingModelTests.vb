Imports Xunit

''' <summary>
''' The reporting model against the shipped schema (DB\TorbeVio.sql) on the MariaDB server that .ci/run
''' starts on 127.0.0.1, through the queries that Login, AddNewLocation and the sync engine make, reached as
''' the counter reaches it: by the config file's connection string TorbeVioEntities.
''' </summary>
Public Class ReportingModelTests
    ''' <summary>
    ''' Every context below is opened on this one config entry.
    ''' </summary>
    Private ReadOnly ConnString As String = System.Configuration.ConfigurationManager.ConnectionStrings("TorbeVioEntities").ConnectionString

    <Fact>
    Public Sub CustomerLogsInAddsALocationAndItsCountsUpload()
        ' A new address on each run means exactly one row can match below, however many times the
        ' test has run against the same server.
        Dim username As String = "trial-" & Guid.NewGuid().ToString("N") & "@shop.example"
        Dim password As String = "secret"
        Using rampctx As New TorbeVioEntities(ConnString)
            rampctx.ru_Customers.Add(New ru_Customers With {.LoginEmail = username, .LoginPassword = password, .BusinessName = "30 Day Trial", .is30DayTrial = True, .SignUpDate = Now.Date})
            rampctx.SaveChanges()
        End Using

        Dim e As New TorbeVioEntities(ConnString)
        Dim q = From tbl In e.ru_Customers
                Where tbl.LoginEmail = username And tbl.LoginPassword = password
        Assert.Equal(1, q.Count)
        Dim customer As ru_Customers = q.First()
        Assert.True(customer.is30DayTrial)
        Dim wrongPassword As String = "guess"
        ' The wrong password finds no row, so the query depends on both columns and not just the
        ' email.
        Assert.Equal(0, (From tbl In e.ru_Customers Where tbl.LoginEmail = username And tbl.LoginPassword = wrongPassword).Count)

        ' LocationID is left unset here and read back after SaveChanges, where it is expected to
        ' hold the key the database generated.
        Dim newLocation As New ru_Customers_Location With {.CustomerID = customer.CustomerID, .LocationName = "Front door"}
        Using ctx As New TorbeVioEntities(ConnString)
            ctx.ru_Customers_Location.Add(newLocation)
            ctx.SaveChanges()
        End Using
        Dim locationID As Long = newLocation.LocationID
        ' A fresh context makes this read come from the database, not from the entity the saving
        ' context still tracks.
        Assert.Equal("Front door", (From tbl In New TorbeVioEntities(ConnString).ru_Customers_Location Where tbl.LocationID = locationID).Single().LocationName)

        ' With 45 ms in the value, the exact-match lookup below finds the row only if the stored
        ' EntryTime keeps the milliseconds.
        Dim entryTime As Date = #12/16/2026 9:05:07 AM#.AddMilliseconds(45)
        Using torbevioCtx As New TorbeVioEntities(ConnString)
            torbevioCtx.ru_Metric_PeopleCounter.Add(New ru_Metric_PeopleCounter With {.LocationID = locationID, .EntryTime = entryTime})
            torbevioCtx.SaveChanges()
        End Using
        ' Checks from a separate context, so the count reflects what was written to the server.
        Using reportingCtx As New TorbeVioEntities(ConnString)
            Dim existing = From tbl In reportingCtx.ru_Metric_PeopleCounter Where tbl.EntryTime = entryTime And tbl.LocationID = locationID
            Assert.Equal(1, existing.Count)
        End Using
    End Sub
End Class
