' Talks to a serial scale to list the sessions it stores, download one session's records into a
' dsSession dataset, and delete the newest session. listSessions should run first: it takes the
' session device from the message handler into the device field and stores the listed session ids
' in m_ids, which canClearSession and clearSession then use to find and drop the newest one.
' getSessionRecords reuses that device. It sends the "SA" query and builds the reply into lines. A
' matching header goes to captureSessFields and the record lines after it go to captureRecFields,
' which parse them with the class regexes and add dataset rows. Two layouts are accepted: a full
' one with field definitions, timestamps and record ids, and a short "7000" one with only name and
' id, or MID and EID.
Imports saltbush.IO
Imports saltbush.IO.Serial.Devices
Imports saltbush.IO.Serial.Devices.Interfaces
Imports System.Text.RegularExpressions

<sessionPlugin("Aleis", "all models", IDevice.eDev.Scale, False)> _
Public Class session_Aleis
    Implements ISession

    Private Structure data_type
        Dim name As String 'name of field passed back from instrument
        Dim sval As String 'the last reading in that field
        Dim isNum As Boolean 'isNum indicates if the data is numeric or free text.
        Dim width As Integer 'the maximum width of the data field.
    End Structure

    ''' <summary>
    ''' Full session header: a word name, whitespace, a numeric id, then four field definitions,
    ''' each made of a name of up to three word characters, a numeric width and a 0/1 type flag. An
    ''' example is "Session 5,WT,6,0,TAG,16,1,AB,3,1,CD,2,1".
    ''' </summary>
    Const PATT_SESS As String = "^(?<NAME>\w+)\s(?<ID>\d+),(?<F1>\w{0,3}),(?<F1W>\d+),(?<F1T>[01]),(?<F2>\w{0,3}),(?<F2W>\d+),(?<F2T>[01]),(?<F3>\w{0,3}),(?<F3W>\d+),(?<F3T>[01]),(?<F4>\w{0,3}),(?<F4W>\d+),(?<F4T>[01])$"
    ''' <summary>
    ''' Short header with only NAME and ID. With ExplicitCapture these are groups 1 and 2, the same
    ''' numbers they have in PATT_SESS.
    ''' </summary>
    Const PATT_SESS7000 As String = "^(?<NAME>\w+)\s(?<ID>\d+)"
    ''' <summary>
    ''' Full record: the record id, then anything, then a three-digit MID, an optional separator and
    ''' a 12 to 16 digit EID. After that come a DDMMYYHHmmSS stamp and four free fields of up to 16
    ''' characters each.
    ''' </summary>
    Const PATT_RECORD As String = _
    "^(?<RECID>\d+),.*\d?(?<MID>\d{3})[\,,;,\s]?(?<EID>\d{12,16}),(?<DD>\d\d)(?<MM>\d\d)(?<YY>\d\d)(?<HH>\d\d)(?<min>\d\d)(?<SS>\d\d),(?<F1>.{0,16}),(?<F2>.{0,16}),(?<F3>.{0,16}),(?<F4>.{0,16})$"

    ''' <summary>
    ''' Short record: only MID (group 1) and EID (group 2), with no record id, stamp or fields.
    ''' </summary>
    Const PATT_RECORD7000 As String = _
    "^.*\d?(?<MID>\d{3})[\,,;,\s]?(?<EID>\d{12,16})"

    ''' <summary>
    ''' ExplicitCapture means only named groups are numbered. The capture methods depend on this
    ''' when they turn group numbers back into names with GroupNameFromNumber.
    ''' </summary>
    Private m_rec_regex As New Regex(PATT_RECORD, RegexOptions.Compiled Or RegexOptions.ExplicitCapture)
    Private m_sess_regex As New Regex(PATT_SESS, RegexOptions.Compiled Or RegexOptions.ExplicitCapture)
    Private m_sess_regex7000 As New Regex(PATT_SESS7000, RegexOptions.Compiled Or RegexOptions.ExplicitCapture)

    Private m_rec_regex7000 As New Regex(PATT_RECORD7000, RegexOptions.Compiled Or RegexOptions.ExplicitCapture)

    Private mobjMessage As IMessage
    ''' <summary>
    ''' connection to the device for data retrieval
    ''' </summary>
    ''' <remarks>
    ''' set by listSessions() and clearSession() from the session device
    ''' supplied by the message handler.
    ''' </remarks>
    Private device As commport

    Public Property Message() As IMessage Implements Devices.Interfaces.ISession.Message
        Get
            Return mobjMessage
        End Get
        Set(ByVal value As IMessage)
            mobjMessage = value
        End Set
    End Property


    Sub New(ByRef objMsg As IMessage)
        mobjMessage = objMsg
    End Sub

    ''' <summary>
    ''' Holds the session ids in the order listSessions found them, followed by a -1 terminator, for
    ''' example {3, 7, -1}. clearSession and canClearSession treat the entry just before the first
    ''' -1 as the newest session.
    ''' </summary>
    Private m_ids(0) As Integer

    Public Function clearSession(ByVal session_id As String) As Boolean Implements Devices.Interfaces.ISession.clearSession
        ' The device is refreshed from the message handler here and in listSessions.
        ' getSessionRecords relies on the value stored by whichever of these ran last.
        device = Message.getSessionDevice()
        If IsNothing(device) Then
            MsgBox("Error: no serial connection sent to Aleis session handler!")
            Return False
        End If

        Try
            With device.driver

                ' The scale is only written to when its state is enabled or higher. Whatever
                ' happens, the state is set back to enabled afterwards.
                If .state >= IDevice.eState.enabled Then
                    Try
                        Message.StatusMessage(.name & " deleting newest file...")
                        If .isOpen = False Then .Open()
                        ' The status text above describes this command as deleting the newest file
                        ' on the scale.
                        .Write("C" & vbCr)
                        ' Overwrites the newest id with -1 so the terminator moves back one place.
                        ' For example, {3, 7, -1} becomes {3, -1, -1}, and canClearSession then
                        ' treats 3 as the newest. If there is no -1, or it sits at index 0, the
                        ' index is negative, and the exception is swallowed by the silent Catch
                        ' below.
                        m_ids(Array.IndexOf(m_ids, -1) - 1) = -1
                        ' Waits for the scale to act on the command and lets the form process
                        ' pending events, so the UI stays responsive.
                        Threading.Thread.Sleep(.writeRead_Delay)
                        System.Windows.Forms.Application.DoEvents()

                    Catch
                        '-silence
                    End Try
                End If
                .state = IDevice.eState.enabled
            End With
        Catch ex As Exception
        End Try
        ' Returns True whenever a device was supplied, whether or not the delete command got
        ' through.
        Return True
    End Function
    ''' <summary>
    ''' Fills the session records dataset with the results of downloading the data from scale
    ''' </summary>
    ''' <param name="session_id">
    ''' the number of the session to download
    ''' </param>
    ''' <param name="ds">
    ''' the data set to fill (it is passed by reference and can be examined after the call for the 
    ''' records).
    ''' </param>
    ''' <returns>the number of records pulled from the scale</returns>
    ''' <remarks>
    ''' session_id is supplied by the user as a separate form acquires the list.
    ''' 
    ''' readstate is reported to the user in the status_message supplied by the form.
    ''' </remarks>
    Public Function getSessionRecords(ByVal session_id As String, ByRef ds As dsSession) As Integer Implements Devices.Interfaces.ISession.getSessionRecords
        ' Only bytes above 13 are added to the line. CR (13) or LF (10) ends a non-empty line, and
        ' other control bytes are dropped.
        Dim buf As Byte 'holds the byte recieved from scale
        Dim rec As String 'holds the record being transferred from the scale

        Dim lastSessName As String = ""
        Dim lastSessId As Integer = 0
        Dim nrecs As Integer = 0
        Try
            ' Uses the device field set by an earlier listSessions or clearSession call. If
            ' neither has run, the field is Nothing and the outer Catch reports the error in a
            ' message box.
            With device
                If .available AndAlso .driver.state >= IDevice.eState.enabled Then 'we may read

                    .driver.state = IDevice.eState.busyIn

                    'now we need a delimited record

                    rec = "" 'no record yet

                    'Start a little line listener
                    'we need to cope with two sessions in the same file. To do this, when the second session header
                    'is found, a special flag is set and the keyword "session" is watched for to cancel the flag.
                    Dim in_session As Boolean

                    Try
                        ' Matches "session", one or more whitespace characters and the requested
                        ' id, ignoring case. Only the header of the chosen session turns on record
                        ' capture.
                        Dim headerReg As New Regex("session\s{1,}" & session_id, RegexOptions.Compiled Or RegexOptions.IgnoreCase)
                        ' Record lines are checked against the driver's own pattern before they
                        ' are handed to captureRecFields, which then parses them with the class
                        ' regexes.
                        Dim recordReg As New Regex(.driver.pattern, RegexOptions.Compiled)
                        Dim sessreg As New Regex("session", RegexOptions.IgnoreCase)
                        If .driver.isOpen = False Then .driver.Open()
                        ' Sends the same "SA" query that listSessions uses; the wanted session is
                        ' picked out of the full reply. The doubled delay gives the scale time to
                        ' start answering before reading begins.
                        .driver.Write("SA" & vbCr) '"session?" query
                        Message.StatusMessage(.driver.name & ": reading session records...")
                        System.Threading.Thread.Sleep(.driver.writeRead_Delay * 2)
                        System.Windows.Forms.Application.DoEvents()
                        rec = ""
                        in_session = False
                        ' The loop runs until Read returns -1. It ends early once a later line
                        ' containing "session" follows the captured session.
                        Do While .driver.Read(buf) <> -1
                            If buf > 13 Then
                                rec = rec & Chr(buf) 'build up the "rec" to parse for carriage return
                            ElseIf (buf = 13 Or buf = 10) AndAlso rec > "" Then
                                rec = rec.Trim
                                ' Once inside the session, any line mentioning "session" marks the
                                ' start of the next session and ends the download. Every other
                                ' line skips the header check and goes straight to record
                                ' matching.
                                If in_session Then
                                    If sessreg.IsMatch(rec) Then
                                        'bail out of searching for start of second session
                                        in_session = False
                                    End If
                                    If in_session Then GoTo next_record
                                    Exit Do
                                End If

                                If headerReg.IsMatch(rec) Then
                                    ' Capture turns on only if the header's id could be parsed. In
                                    ' that case captureSessFields has already added the header
                                    ' row.
                                    in_session = captureSessFields(ds, lastSessName, lastSessId, rec)
                                End If
next_record:
                                If in_session = True And recordReg.IsMatch(rec) Then
                                    If captureRecFields(ds, lastSessName, rec) Then
                                        ' readFull is set after the first record that is stored,
                                        ' and nrecs counts only the lines that produced a dataset
                                        ' row.
                                        .driver.state = IDevice.eState.readFull
                                        nrecs += 1
                                    End If
                                End If
                                rec = ""
                                ' Pauses briefly after each complete line before the next byte is
                                ' read.
                                Threading.Thread.Sleep(50)
                            End If
                        Loop 'read a record

                    Catch ex As Exception
                        ' Any read or parse error sets the state back to enabled. The rows
                        ' gathered so far stay in ds and are still reported below.
                        .driver.state = IDevice.eState.enabled
                    End Try

                End If

                ' Rows.Count includes any rows ds already held before this call, so it can differ
                ' from nrecs.
                If ds.SessionRecord.Rows.Count > 0 Then
                    Message.StatusMessage("Session " & session_id & ": downloaded " & _
                    ds.SessionRecord.Rows.Count.ToString & _
                    " of " & nrecs.ToString & " recs.")
                Else
                    Message.StatusMessage("Nothing in session " & session_id & " to download.")
                End If


            End With

        Catch ex As Exception
            MsgBox("Error in getSessionRecords():" & vbCrLf & ex.Message, vbCritical)
        End Try

        ' Returns the number of records added during this call, or 0 if the device was not
        ' enabled.
        Return nrecs

    End Function


    ''' <summary>
    ''' returns a collection of struct_SessionObjs
    ''' </summary>
    ''' <param name="count">the number of session Objects returned, set by the call used to fill the collection</param>
    ''' <returns>collection of SessionObj structures</returns>
    ''' <remarks>
    ''' The device is taken from the message handler; its answer to the "SA" command
    ''' is scanned for the session numbers.
    ''' </remarks>
    Public Function listSessions(ByRef count As Integer) As struct_SessionObj() Implements ISession.listSessions
        Dim buf As Byte
        Dim verbage As String
        Dim index As Integer
        Dim sessMatch As Match
        Dim groupNumber As Integer
        ' Starts with one slot, and each found session grows the array by one. The returned array
        ' therefore has count + 1 entries, and the last one stays at its default value.
        Dim session_defs(0) As struct_SessionObj

        device = Message.getSessionDevice()
        If IsNothing(device) Then
            MsgBox("Error: no serial connection sent to Aleis session handler!")
            Return Nothing
        End If

        ' Enables the form's delete button before anything is read.
        Message.buttonDelete.Enabled = True

        Try
            With device.driver
                If .state >= IDevice.eState.enabled Then 'we may initialize

                    .state = IDevice.eState.busyOut
                    Try
                        Message.StatusMessage(.name & " getting list of files.")

                        ' Any line containing "Session", whitespace and digits counts as one
                        ' session. The digits become its id.
                        Dim regLine As New Regex("Session\s+(?<SESSION_ID>\d+)", RegexOptions.Compiled Or RegexOptions.IgnoreCase)
                        count = 0
                        If .isOpen = False Then .Open()
                        .Write("SA" & vbCrLf)
                        Threading.Thread.Sleep(2 * .writeRead_Delay)
                        System.Windows.Forms.Application.DoEvents()

                        .state = IDevice.eState.busyIn
                        verbage = ""
                        Do While .Read(buf) <> -1
                            If buf > 13 Then
                                verbage = verbage & Chr(buf)
                            ElseIf buf = 10 Or buf = 13 Then
                                'we have a line, now what do we do with it?
                                verbage = verbage.Trim
                                If regLine.IsMatch(verbage) Then
                                    count += 1
                                    sessMatch = regLine.Match(verbage)
                                    Dim groups As GroupCollection = sessMatch.Groups
                                    groupNumber = regLine.GroupNumberFromName("SESSION_ID")
                                    ' Grows both arrays together. Because m_ids keeps one extra
                                    ' slot, the -1 terminator always sits just after the newest
                                    ' id.
                                    ReDim Preserve session_defs(count)
                                    ReDim Preserve m_ids(count)
                                    m_ids(m_ids.Length - 1) = -1
                                    index = count - 1
                                    ' The id text is taken from the single capture of SESSION_ID.
                                    ' The name is "Session " plus that id, and num is the 1-based
                                    ' position in the list.
                                    session_defs(index).id = groups(groupNumber).Captures(0).Value
                                    m_ids(count - 1) = CInt(session_defs(index).id)
                                    session_defs(index).name = "Session " & session_defs(index).id
                                    session_defs(index).num = count

                                    ' Waits after each found session and updates the status text
                                    ' and button captions, so progress shows while the reply is
                                    ' still arriving.
                                    Threading.Thread.Sleep(.writeRead_Delay)
                                    System.Windows.Forms.Application.DoEvents()
                                    Message.StatusMessage("Found " & count.ToString & " files...")
                                    Message.buttonDelete.Text = "Delete Newest"
                                    Message.buttonDownload.Text = "Download Selected"
                                End If
                                verbage = ""
                            End If
                        Loop
                    Catch
                    End Try
                End If
                .state = IDevice.eState.enabled
            End With
        Catch ex As Exception
        End Try

        Return session_defs
    End Function

    ''' <summary>
    ''' Does nothing and reports success, because getSessionRecords chooses the session by its id.
    ''' </summary>
    Public Function setSession(ByVal session_id As String) As Boolean Implements ISession.setSession
        Return True
    End Function

    ''' <summary>
    ''' These connection members do no work and always report success or a connection. The serial
    ''' port is opened on demand by the other methods.
    ''' </summary>
    Public Function connect() As Boolean Implements Devices.Interfaces.ISession.connect
        Return True
    End Function

    Public Sub disConnect() Implements Devices.Interfaces.ISession.disConnect

    End Sub

    Public ReadOnly Property isConnected() As Boolean Implements Devices.Interfaces.ISession.isConnected
        Get
            Return True
        End Get
    End Property

    Public Function canClearSession(ByVal session_id As String) As Boolean Implements Devices.Interfaces.ISession.canClearSession
        ' Only the newest listed session can be cleared. For example, with m_ids {3, 7, -1} the
        ' scan stops at -1 with newestId 7, so only "7" returns True.
        If m_ids.Length = 0 Then Return False
        Dim newestId As Integer = -1
        For i As Integer = 0 To m_ids.Length - 1
            If m_ids(i) = -1 Then Exit For
            newestId = m_ids(i)
        Next

        Return session_id.Equals(newestId.ToString)
    End Function

    Private Function captureSessFields(ByRef dsSess As dsSession, ByRef sessName As String, ByRef sessId As Integer, ByVal s As String) As Boolean
        'capture the session parameters
        Dim groups As GroupCollection
        Dim caps As CaptureCollection
        Dim groupNum As Integer
        Dim sessMatch As Match

        ' Headers with no field definitions (no commas) are parsed with the 7000 pattern,
        ' which has only NAME and ID.
        If s.Contains(",") Then
            sessMatch = m_sess_regex.Match(s)
        Else
            sessMatch = m_sess_regex7000.Match(s)
        End If

        groups = sessMatch.Groups
        Dim fields(3) As data_type
        ' Defaults apply to any field the header does not define: name "Field1" to "Field4", width
        ' 16, and free text.
        For groupNum = 0 To 3 'default field definitions
            fields(groupNum).sval = ""
            fields(groupNum).width = 16
            fields(groupNum).isNum = False
            fields(groupNum).name = "Field" & (groupNum + 1).ToString
        Next
        sessId = -1
        sessName = "?"
        ' Group names are looked up through m_sess_regex even when the short pattern matched. This
        ' works because NAME and ID are groups 1 and 2 in both patterns. On a failed match no
        ' group has captures, so sessId stays -1 and no row is added.
        For groupNum = 0 To groups.Count - 1
            caps = groups(groupNum).Captures
            If caps.Count > 0 Then
                Dim reg_gn As String = m_sess_regex.GroupNameFromNumber(groupNum).ToUpper
                If reg_gn = "ID" Then
                    sessId = CInt(caps(caps.Count - 1).Value)
                ElseIf reg_gn = "NAME" Then
                    sessName = caps(caps.Count - 1).Value
                ElseIf reg_gn = "F1" Then
                    'the field numbers correspond to 0,1,2... array is 1 less.
                    fields(0).name = caps(caps.Count - 1).Value
                ElseIf reg_gn = "F1T" Then
                    ' A type flag of "0" marks the field as numeric and "1" marks it as free text.
                    fields(0).isNum = CInt(caps(caps.Count - 1).Value) = 0
                ElseIf reg_gn = "F1W" Then
                    fields(0).width = CInt(caps(caps.Count - 1).Value)
                ElseIf reg_gn = "F2" Then
                    fields(1).name = caps(caps.Count - 1).Value
                ElseIf reg_gn = "F2T" Then
                    fields(1).isNum = CInt(caps(caps.Count - 1).Value) = 0
                ElseIf reg_gn = "F2W" Then
                    fields(1).width = CInt(caps(caps.Count - 1).Value)
                ElseIf reg_gn = "F3" Then
                    fields(2).name = caps(caps.Count - 1).Value
                ElseIf reg_gn = "F3T" Then
                    fields(2).isNum = CInt(caps(caps.Count - 1).Value) = 0
                ElseIf reg_gn = "F3W" Then
                    fields(2).width = CInt(caps(caps.Count - 1).Value)
                ElseIf reg_gn = "F4" Then
                    fields(3).name = caps(caps.Count - 1).Value
                ElseIf reg_gn = "F4T" Then
                    fields(3).isNum = CInt(caps(caps.Count - 1).Value) = 0
                ElseIf reg_gn = "F4W" Then
                    fields(3).width = CInt(caps(caps.Count - 1).Value)
                End If
            End If
        Next
        If sessId <> -1 Then
            ' The header's own name is combined with the id, so "Session 5" gives the name
            ' "Session 5" and the id 5.
            sessName = sessName & " " & sessId.ToString
            With dsSess.SessionHeader
                ' The header row is added with today's date. Each of the four fields is passed
                ' with the constants 3 to 6. A fifth empty text field with width 16 is passed with
                ' 7.
                .AddSessionHeaderRow("Aleis", _
                 sessName, sessId, sessId, Today, 0, "", _
                 fields(0).name, _
                 fields(0).isNum, _
                   fields(0).width, 3, "", "", _
                 fields(1).name, _
                 fields(1).isNum, _
                   fields(1).width, 4, "", "", _
                 fields(2).name, _
                 fields(2).isNum, _
                   fields(2).width, 5, "", "", _
                 fields(3).name, _
                 fields(3).isNum, _
                   fields(3).width, 6, "", "", _
                   "", False, 16, 7, "", "")
            End With
        End If
        Erase fields
        ' True only when an id was parsed, which is the value getSessionRecords uses to start
        ' capturing records.
        Return sessId <> -1
    End Function

    Private Function captureRecFields(ByRef dsSess As dsSession, ByVal sessName As String, ByVal s As String) As Boolean
        Dim groups As GroupCollection
        Dim caps As CaptureCollection
        Dim groupNum As Integer
        Dim day As Integer
        Dim month As Integer
        Dim Year As Integer
        Dim hour As Integer
        Dim minute As Integer
        Dim second As Integer
        Dim recId As Integer
        Dim EID As String
        Dim MID As String
        Dim field1 As String
        Dim field2 As String
        Dim field3 As String
        Dim field4 As String
        Dim dtStamp As DateTime
        Dim recMatch As Match
        Dim modtype As String = "9000"

        MID = ""
        EID = ""
        field1 = Nothing
        field2 = Nothing
        field3 = Nothing
        field4 = Nothing

        day = 0
        month = 0
        Year = 0
        hour = 0
        minute = 0
        second = 0
        recId = -1

        ' Lines longer than 27 characters are treated as full records. Shorter ones use the
        ' MID/EID pattern and are marked as model 7000.
        If s.Length > 27 Then
            recMatch = m_rec_regex.Match(s)
        Else
            recMatch = m_rec_regex7000.Match(s)
            modtype = "7000"
        End If
        groups = recMatch.Groups


        ' 1900-01-01 is kept as the stamp for 7000 records and for full records whose date parts
        ' are not a valid date.
        dtStamp = New DateTime(1900, 1, 1)
        For groupNum = 0 To groups.Count - 1
            caps = groups(groupNum).Captures
            If caps.Count > 0 Then
                If modtype = "9000" Then
                    Dim regrecgn As String = m_rec_regex.GroupNameFromNumber(groupNum).ToUpper
                    If regrecgn = "RECID" Then
                        recId = CInt(caps(caps.Count - 1).Value)
                    ElseIf regrecgn = "EID" Then
                        EID = caps(caps.Count - 1).ToString
                    ElseIf regrecgn = "MID" Then
                        MID = caps(caps.Count - 1).ToString.Trim
                    ElseIf regrecgn = "DD" Then
                        day = CInt(caps(caps.Count - 1).Value)
                    ElseIf regrecgn = "MM" Then
                        month = CInt(caps(caps.Count - 1).Value)
                    ElseIf regrecgn = "YY" Then
                        Year = CInt(caps(caps.Count - 1).Value)
                        ' Two-digit years 00 to 49 get 2000 added, and 50 to 99 get 1900 added.
                        If Year < 50 Then
                            Year += 2000
                        Else
                            Year += 1900
                        End If
                    ElseIf regrecgn = "MIN" Then
                        minute = CInt(caps(caps.Count - 1).Value)
                    ElseIf regrecgn = "HH" Then
                        hour = CInt(caps(caps.Count - 1).Value)
                    ElseIf regrecgn = "SS" Then
                        second = CInt(caps(caps.Count - 1).Value)
                    ElseIf regrecgn = "F1" Then
                        field1 = caps(caps.Count - 1).Value
                    ElseIf regrecgn = "F2" Then
                        field2 = caps(caps.Count - 1).Value
                    ElseIf regrecgn = "F3" Then
                        field3 = caps(caps.Count - 1).Value
                    ElseIf regrecgn = "F4" Then
                        field4 = caps(caps.Count - 1).Value
                    End If
                Else 'PHDP4minex 7000
                    ' Names are looked up in the full pattern's numbering. The short match's group
                    ' 1 (its MID) therefore appears as "RECID" and its group 2 (its EID) as "MID",
                    ' which is why the branches below assign them crosswise.
                    Dim regrecgn As String = m_rec_regex.GroupNameFromNumber(groupNum).ToUpper
                    If regrecgn = "MID" Then
                        EID = caps(caps.Count - 1).ToString
                    ElseIf regrecgn = "RECID" Then 
                        MID = caps(caps.Count - 1).ToString.Trim
                    End If
                End If
            End If
        Next
        ' When both parts are present the stored id is MID, a space, then EID. For example, MID
        ' "123" and EID "456789012345" give "123 456789012345".
        If EID <> "" AndAlso MID <> "" Then
            EID = MID & " " & EID
        End If
        'set the id
        If EID.Length > 0 Then
            If modtype = "9000" Then
                ' An impossible date such as day 00 keeps the 1900-01-01 stamp.
                Try
                    dtStamp = New DateTime(Year, month, day, hour, minute, second)
                Catch ex As ArgumentOutOfRangeException
                End Try
            End If
            ' A row is added only when an EID was found. 7000 records get recId -1 and empty
            ' fields, because their Nothing values are never replaced.
            With dsSess.SessionRecord
                .AddSessionRecordRow(sessName, EID, recId, _
                                     NULL.Weight, _
                                     dtStamp, field1, _
                                     field2, field3, field4, _
                                     "")
            End With
        End If
        ' Tells getSessionRecords whether a row was added, so it can count the record and set
        ' readFull.
        Return EID.Length > 0
    End Function


End Class
