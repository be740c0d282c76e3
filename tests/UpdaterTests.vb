Imports Xunit

Public Class UpdaterTests
    ''' <summary>
    ''' Application_Startup parses the arguments into Options and updates only when AllPopulated.
    ''' </summary>
    <Fact>
    Public Sub UpdateRunsOnlyWithAllThreeOptions()
        Dim given As New FootfallUpdater.Options
        ' ParseArguments fills the Options instance it is given; -p, -z and -e are all supplied
        ' here.
        Call New CommandLine.Parser().ParseArguments({"-p", "3932", "-z", "footfallupdate.zip", "-e", "Footfall Counter.exe"}, given)
        Assert.True(given.AllPopulated)
        Assert.Equal("footfallupdate.zip", given.zipFileName)

        Dim missing As New FootfallUpdater.Options
        ' Only -e is left out, and that one gap is enough to make AllPopulated false, so no update
        ' would run.
        Call New CommandLine.Parser().ParseArguments({"-p", "3932", "-z", "footfallupdate.zip"}, missing)
        Assert.False(missing.AllPopulated)
    End Sub
End Class
