''' <summary>
''' The plug-in as the host runs it: loaded by the host's loader with the host's message handler
''' and the Aleis scale stand-in. None of these takes a path that shows a message box.
''' </summary>
Public Class SessionAleisTests
    Private ReadOnly SCALE_MEMORY() As String = { _
        "Session 3,WT,6,0,BRD,8,1,PAD,4,1,SEX,1,1", _
        "1,982 000123456789,150623101530,412.5,Angus,P1,", _
        "2,982 000123456790,150623101712,398.0,Hereford,P1,S", _
        "Session 10", _
        "982 000123456791", _
        "982 000123456792", _
        "Session 12,WT,6,0,,8,1,,4,1,,1,1", _
        "1,982 000123456793,020124083000,501.5,,,", _
        "#982 000123456799", _
        "2,982000123456794,311287235959,488.0,,,"}

    Private msg As HostMessage
    Private status As New StringWriter

    ''' <summary>
    ''' Redirecting the console comes before loading, so the loader's "Loaded session plug-in" line
    ''' and every status message that HostMessage prints end up in status, which the tests then
    ''' search.
    ''' </summary>
    Private Function start() As ISession
        Console.SetOut(status)
        msg = New HostMessage(New commport(New AleisScale(SCALE_MEMORY)))
        Return Host.loadPlugin(msg)
    End Function

    Private Function listed(ByVal session As ISession) As Integer
        Dim count As Integer
        session.listSessions(count)
        Return count
    End Function

    ''' <summary>lists the sessions, then downloads one into ds</summary>
    Private Function download(ByVal session_id As String, ByVal ds As dsSession) As Integer
        Dim session As ISession = start()
        listed(session)
        Return session.getSessionRecords(session_id, ds)
    End Function

    <Fact>
    Public Sub HostLoadsThePluginByItsAttribute()
        Dim session As ISession = start()
        Assert.IsType(Of Control.Session.session_Aleis)(session)
        Assert.Same(msg, session.Message)
        Assert.Contains("Loaded session plug-in session_Aleis: Aleis, all models, Scale", status.ToString)
    End Sub

    <Fact>
    Public Sub ListSessionsGivesEachSessionOnTheScale()
        Dim session As ISession = start()
        Dim count As Integer
        Dim sessions() As struct_SessionObj = session.listSessions(count)
        Assert.Equal(3, count)
        ' Only the first count entries are compared, so the array may hold more slots than
        ' sessions; the ids are the numbers after "Session" in the header lines, in the order they
        ' appear in memory.
        Assert.Equal({"3", "10", "12"}, sessions.Take(count).Select(Function(s) s.id))
        Assert.Equal("Session 12", sessions(2).name)
        ' num counts sessions from 1 in memory order, so "Session 12", the third header line, gets
        ' 3.
        Assert.Equal(3, sessions(2).num)
        Assert.True(msg.buttonDelete.Enabled)
        Assert.Equal("Delete Newest", msg.buttonDelete.Text)
        Assert.Equal("Download Selected", msg.buttonDownload.Text)
        Assert.Contains("Found 3 files...", status.ToString)
    End Sub

    <Fact>
    Public Sub DownloadOfALongSessionStopsAtTheNextSession()
        Dim ds As New dsSession
        Assert.Equal(2, download("3", ds))
        Dim header As DataRow = ds.SessionHeader.Rows(0)
        Assert.Equal(1, ds.SessionHeader.Rows.Count)
        ' The header line "Session 3,WT,6,0,BRD,8,1,PAD,4,1,SEX,1,1" gives one name, width and
        ' flag per field, so BRD is Field2 with width 8 and SEX is Field4 after PAD.
        Assert.Equal({"Session 3", "WT", "BRD", "SEX"}, {header("SessionName"), header("Field1Name"), header("Field2Name"), header("Field4Name")})
        Assert.Equal(8, header("Field2Width"))
        Dim rec As DataRow = ds.SessionRecord.Rows(0)
        Assert.Equal({"Session 3", "982 000123456789", "412.5", "Angus", "P1", ""}, _
                     {rec("SessionName"), rec("EID"), rec("Field1"), rec("Field2"), rec("Field3"), rec("Field4")})
        Assert.Equal(1, rec("RecordId"))
        ' The line's 412.5 goes to Field1 because WT is the first field, and the Weight column
        ' holds NULL.Weight.
        Assert.Equal(NULL.Weight, rec("Weight"))
        ' "150623101530" reads as day, month, two-digit year, hour, minute and second, which gives
        ' 15 June 2023 at 10:15:30.
        Assert.Equal(New DateTime(2023, 6, 15, 10, 15, 30), rec("TimeStamp"))
        ' The download stops at the "Session 10" line, so only the two record lines under "Session
        ' 3" are read.
        Assert.Contains("Session 3: downloaded 2 of 2 recs.", status.ToString)
    End Sub

    <Fact>
    Public Sub DownloadOfAShortSessionGivesDefaultFieldsAndTagsOnly()
        Dim ds As New dsSession
        Assert.Equal(2, download("10", ds))
        Dim header As DataRow = ds.SessionHeader.Rows(0)
        ' "Session 10" has no field list, so each field is named "Field" plus its number, is not
        ' numeric and is 16 wide.
        Assert.Equal({"Field1", "Field4"}, {header("Field1Name"), header("Field4Name")})
        Assert.Equal(False, header("Field1IsNum"))
        Assert.Equal(16, header("Field1Width"))
        Dim rec As DataRow = ds.SessionRecord.Rows(1)
        Assert.Equal("982 000123456792", rec("EID"))
        ' A line that holds only a tag has no time, so its TimeStamp is 1 January 1900.
        Assert.Equal(New DateTime(1900, 1, 1), rec("TimeStamp"))
    End Sub

    <Fact>
    Public Sub DownloadOfASessionNotOnTheScaleReadsNothing()
        Dim ds As New dsSession
        ' Session 9 has no header line on the scale, so nothing is read and no header row is
        ' added.
        Assert.Equal(0, download("9", ds))
        Assert.Equal(0, ds.SessionHeader.Rows.Count)
        Assert.Contains("Nothing in session 9 to download.", status.ToString)
    End Sub

    ''' <summary>
    ''' The last session reads to the end of the answer: type 0 marks a numeric field, two-digit
    ''' years pivot at 50, a tag without a separator still splits into MID and EID, and a line
    ''' that misses the driver's pattern is no record.
    ''' </summary>
    <Fact>
    Public Sub DownloadRulesForFlagsYearsTagsAndPattern()
        Dim ds As New dsSession
        Assert.Equal(2, download("12", ds))
        Dim header As DataRow = ds.SessionHeader.Rows(0)
        Assert.Equal({True, False}, {header("Field1IsNum"), header("Field2IsNum")})
        ' "020124083000" has year 24, which is below the pivot of 50, so it becomes 2024.
        Assert.Equal(2024, ds.SessionRecord.Rows(0)("TimeStamp").Year)
        Dim rec As DataRow = ds.SessionRecord.Rows(1)
        ' Year 87 is at or above the pivot, so "311287235959" gives 31 December 1987 at 23:59:59;
        ' "#982 000123456799" fails the pattern "^\d" and is not counted, so the total stays at 2.
        Assert.Equal(New DateTime(1987, 12, 31, 23, 59, 59), rec("TimeStamp"))
        Assert.Equal("982 000123456794", rec("EID"))
    End Sub

    <Fact>
    Public Sub DeleteClearsOnlyTheNewestSessionThenTheOneBefore()
        Dim session As ISession = start()
        listed(session)
        ' Only the newest session, 12, can be cleared; the scale's "C" command removes lines from
        ' the last "Session" line to the end of memory, and after that "Session 10" becomes the
        ' newest.
        Assert.False(session.canClearSession("10"))
        Assert.True(session.canClearSession("12"))
        Assert.True(session.clearSession("12"))
        Assert.False(session.canClearSession("12"))
        Assert.True(session.canClearSession("10"))
        ' Clearing session 12 removes four of the ten lines, which leaves sessions 3 and 10.
        Assert.Equal(2, listed(session))
    End Sub

    <Fact>
    Public Sub ConnectionMembersReportSuccess()
        Dim session As ISession = start()
        Assert.True(session.setSession("3"))
        Assert.True(session.connect())
        session.disConnect()
        ' isConnected is still True after disConnect.
        Assert.True(session.isConnected)
    End Sub
End Class
