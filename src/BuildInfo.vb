''' <summary>
''' Derives a version string from the running assembly file's last write time: a fixed "1.3", then
''' days since 2000-01-01, then seconds into that day.
''' </summary>
Module BuildInfo
    Public ReadOnly Property Version As String
        Get
            Dim path = System.Reflection.Assembly.GetExecutingAssembly().Location
            Dim dt = System.IO.File.GetLastWriteTime(path)

            Dim baseDt = New DateTime(2000, 1, 1)
            ' Both sides are cut to midnight, so only whole calendar days count.
            Dim daysSinceBase = (dt.Date - baseDt.Date).Days
            ' A file written 2000-01-02 01:00:00 local time gives "1.3.1.3600".
            Dim secondsOfDay = CInt(dt.TimeOfDay.TotalSeconds)
            Return $"1.3.{daysSinceBase}.{secondsOfDay}"
        End Get
    End Property
End Module
