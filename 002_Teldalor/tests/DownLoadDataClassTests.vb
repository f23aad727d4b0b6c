<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' DownLoadDataClass on the TDSPortX stand-in, joined as MainForm joins them. Every meter here
''' holds records; a download that shows a message runs through Dismissing, which closes it.
''' </summary>
Public Class DownLoadDataClassTests

  Private Shared Function Meter(ByVal meterName As String, ByVal model As String, ByVal ParamArray records() As String) As DownLoadDataClass
    Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), "tdsmeter-test.txt")
    ' "port 3" agrees with the port passed to the constructor below.
    Dim lines As New List(Of String) From {"port 3", "model " & model}
    For Each r As String In records
      lines.Add("record " & r)
    Next
    IO.File.WriteAllLines(path, lines)
    Environment.SetEnvironmentVariable("TELDALOR_TDSPORTX", path)
    Return New DownLoadDataClass(meterName, 3)
  End Function

  Private Shared Function Row(ByVal table As DataTable, ByVal i As Integer) As String
    ' Empty cells print as nothing, so a record with only a date and time gives
    ' 04/09/2005|10:00||||||.
    Return String.Join("|", Array.ConvertAll(table.Rows(i).ItemArray, Function(o) o.ToString))
  End Function

  ''' <summary>Runs a download, closing each message box that it opens as a user clicking OK.</summary>
  Private Shared Function Dismissing(ByVal download As Func(Of DataTable)) As DataTable
    Using clicker As New Windows.Forms.Timer With {.Interval = 200}
      AddHandler clicker.Tick, Sub()
                                 ' The loop goes backwards because closing a form removes it from
                                 ' OpenForms and would shift the later indexes.
                                 For i As Integer = Windows.Forms.Application.OpenForms.Count - 1 To 0 Step -1
                                   If Windows.Forms.Application.OpenForms(i).Modal Then Windows.Forms.Application.OpenForms(i).Close()
                                 Next
                               End Sub
      clicker.Start()
      ' The timer keeps ticking while the download runs and is disposed once it returns.
      Return download()
    End Using
  End Function

  <Fact>
  Public Sub ConnectsOnItsPortByDetectionAndNotOnAnother()
    Meter("TD-3249", "TD3249", "1 04/13/2005,06:30 pm,1,165,Gen,0")
    Assert.True(New DownLoadDataClass("TD-3249", 3).OpenComPort())
    ' Port 0 asks for detection, which finds the meter on port 3; port 4 is not where the script's
    ' meter answers.
    Assert.True(New DownLoadDataClass("TD-3249", 0).OpenComPort())
    Assert.False(New DownLoadDataClass("TD-3249", 4).OpenComPort())
  End Sub

  <Theory>
  <InlineData("TD-4225", "TD4225C", True)>
  <InlineData("TD-3026", "TD3018", True)>
  <InlineData("TD-3026", "TD3026A", True)>
  <InlineData("TD-3022", "TD3022", True)>
  <InlineData("TD-3250", "TD3258", True)>
  <InlineData("TD-3249", "TD3227", False)>
  Public Sub ModelRulesResolveTheModelTheMeterReports(ByVal meterName As String, ByVal model As String, ByVal found As Boolean)
    Dim dl As DownLoadDataClass = Meter(meterName, model, "1 04/13/2005,06:30 pm,1,165,Gen,0")
    Assert.Equal(found, dl.OpenComPort())
    ' Only a found model goes on to a download, which must give the script's single record.
    If found Then Assert.Equal(1, dl.getLastNRecord(10).Rows.Count)
  End Sub

  <Fact>
  Public Sub DownloadsTheLastNRecordsOfEachType()
    Dim dl As DownLoadDataClass = Meter("TD-3227", "TD3227",
      "1 04/13/2005,06:30 pm,1,165,AC,0", "1 04/12/2005,07:05 am,1,98,QC,0", "1 04/11/2005,09:15 pm,2,130,85,72",
      "1 04/10/2005,10:00 am,61,5.6,7.25", "1 04/09/2005,10:00 am,9,1")
    Assert.True(dl.OpenComPort())
    ' The script holds five records but N is 4, so the newest four come back, newest first; 06:30
    ' pm appears as 06:30.
    Dim table As DataTable = dl.getLastNRecord(4)
    Assert.Equal(4, table.Rows.Count)
    Assert.Equal("04/13/2005|06:30|1|165|0|0|1|AC", Row(table, 0))
    Assert.Equal("04/12/2005|07:05|1|98|0|0|3|", Row(table, 1))
    Assert.Equal("04/11/2005|09:15|2|130|85|72|0|", Row(table, 2))
    Assert.Equal("04/10/2005|10:00|61|56|72.5|0|0|", Row(table, 3))
    ' With N of 9, more than the five held, the fifth record still comes back, its missing fields
    ' left blank.
    Assert.Equal("04/09/2005|10:00||||||", Row(dl.getLastNRecord(9), 4))
  End Sub

  <Fact>
  Public Sub DownloadsAndClearsEachUserOfADualUserMeter()
    Dim dl As DownLoadDataClass = Meter("TD-3232", "TD3232", "1 04/13/2005,06:30 pm,1,165,Gen,0",
      "2 04/12/2005,07:05 am,1,98,Ket,0", "2 04/11/2005,09:15 pm,6,110,Gen,0")
    Assert.True(dl.OpenComPort())
    Assert.Equal("04/13/2005|06:30|1|165|0|0|0|", Row(dl.getLastNRecord(10, 1), 0))
    Dim user2 As DataTable = dl.getLastNRecord(10, 2)
    Assert.Equal("04/12/2005|07:05|1|98|0|0|Ket|", Row(user2, 0))
    Assert.Equal("04/11/2005|09:15||||||", Row(user2, 1))
    Assert.True(dl.ClearMemory(1))
    ' Clearing user 1 leaves both records of user 2.
    Assert.Equal(2, dl.getLastNRecord(10, 2).Rows.Count)
    Assert.True(dl.ClearMemory())
  End Sub

  <Fact>
  Public Sub BlankRecordsAreSkippedAndTheOthersKept()
    Dim dl As DownLoadDataClass = Meter("TD-3232", "TD3232", "1 04/13/2005,06:30 pm,1,165,Gen,0", "1 ",
      "1 04/11/2005,07:05 am,1,98,AC,0", "2 04/12/2005,07:05 am,1,98,Gen,0", "2 ", "2 04/10/2005,09:15 pm,1,110,PC,0")
    Assert.True(dl.OpenComPort())
    ' The blank record after the first is skipped, so row 1 is the next real record; Dismissing
    ' closes the message the download shows.
    Assert.Equal("04/11/2005|07:05|1|98|0|0|1|AC", Row(Dismissing(Function() dl.getLastNRecord(10)), 1))
    Assert.Equal("04/10/2005|09:15|1|110|0|0|2|PC", Row(Dismissing(Function() dl.getLastNRecord(10, 2)), 1))
  End Sub

  <Fact>
  Public Sub SetsTheClockThenClosesAndDisconnects()
    Dim dl As DownLoadDataClass = Meter("TD-3249", "TD3249", "1 04/13/2005,06:30 pm,1,165,Gen,0")
    Assert.True(dl.OpenComPort())
    Assert.StartsWith("TDSPortX", dl.GetVersion())
    Assert.True(dl.setMeterDateTime(2026, 3, 7, 9, 5))
    Assert.True(dl.CloseCOMPort())
    Assert.False(dl.ClearMemory())
    Assert.True(dl.OpenComPort())
    dl.DisconnectWithHID()
    ' DisconnectWithHID also leaves the meter unreachable, so even the clock, which needs only an
    ' open port, fails.
    Assert.False(dl.setMeterDateTime(2026, 3, 7, 9, 5))
  End Sub

End Class
