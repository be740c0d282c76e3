''' <summary>
''' Holds one detection, and Save stores it as a local Entry with isDBSynced 0 for the sync engine
''' to find. The constructor records the current time as the last detection.
''' </summary>
Public Class DetectedObject
    Property CameraID As String
    Property Time As DateTime = Now

    Property MotionLevel As Double
    Property FileName As String

    Public Sub Save()
        Dim ctx = New FootfallCounterEntities()
        Dim item = New Footfall_Counter.Entry
        With item
            .EntryTime = Me.Time
            .ImageURL = Me.FileName
            .EntryDate = Me.Time
            .isDBSynced = 0
        End With
        ctx.Entries.Add(item)
        ctx.SaveChanges()
    End Sub


    Sub New()
        My.Settings.LastDetection = Now
        My.Settings.Save()
    End Sub


End Class
