''' <summary>
''' Derives an offset from the project version's build number and flags the build as stale when it
''' lags the current day count.
''' </summary>
Friend Module BuildAgeCheck

  Friend BuildStale As Boolean = False

  <System.Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
  Friend Function GetBuildOffset() As Int32


    Dim currentTime As DateTime = DateAndTime.Now
    Dim epoch As New DateTime(2000, 1, 1)
    Dim elapsed As TimeSpan = (currentTime.Subtract(epoch))
    Dim elapsedDays As Long = Math.Round(elapsed.TotalDays())
    currentTime = DateAndTime.Now
    If currentTime.Year > 2013 Then
      ' The build number is compared as a day count since the epoch; a gap of more than 150 days
      ' sets BuildStale.
      If (elapsedDays - AppInstances.GetProjectStore().Info.Version.Build) > 150 Then
        BuildStale = True
      End If
    End If
    Return AppInstances.GetProjectStore().Info.Version.Build - 3000


  End Function
End Module
