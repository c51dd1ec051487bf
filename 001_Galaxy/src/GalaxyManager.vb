''' <summary>
''' Wraps a remote panel reached through a ClassSIA object: ASCII commands and queries go out to the
''' panel's address, and SIA messages arriving on the listening port are built into SiaEvent objects
''' and raised as events. Every public command or query goes through SendFreeCommand or
''' SendFreeQuery, which log in again once NextLoginDate has passed, and then through SendCommand,
''' which retries empty replies. Query replies lose their first and last characters before the typed
''' helpers check the echoed prefix and decode the rest. Incoming data is stateful: a '#' line
''' starts a new LastEvent, a data-block line fills it, and an 'A' line completes it and raises
''' SIAEventArrived, so the three lines must arrive in that order.
''' </summary>
Public Class GalaxyManager
    Enum ZoneStates
        UnOmitted
        Omitted
    End Enum
    Enum ZonePhysicalStates
        TamperSC
        LowResistance
        Closed
        HighResistance
        Open
        TamperOC
        Masked
        TamperCV
        Fault
    End Enum
    Enum ZoneActions '''''''''Possible Values of "ZoneAction" Parameter
        UnOmit
        Omit
    End Enum
    Enum GroupActions '''''''''Possible Values of "GroupAction" Parameter
        UnSet
        [Set]
        PartSet
        SystemReset
        AbortSet
        ForceSet
        GroupNone
    End Enum
    Enum GroupArmStates
        Unset
        Set_
        PartSet
    End Enum
    Enum GroupAlarmStates
        Normal
        Alarm
        ResetRequired
        ReadyToSet
        TimeLocked
    End Enum

    ''' <summary>
    ''' Filled piece by piece from several incoming lines; Serialize gives one line such as "14:05
    ''' BA z=1012 gr=1 SIA=... - text".
    ''' </summary>
    Public Class SiaEvent
        Public SiteCode As Long
        Public Description As String
        Public SiaDataBlock As String
        Public EventCode As String
        Public EventDescription As String
        Public NewAlarm As Boolean
        Public Time As Date
        Public Group As Integer
        Public User As Integer
        Public Peripheral As Integer
        Public Zone As Integer
        Public ExternalID As Long
        Public Function Serialize() As String
            Return Time.ToString("HH:mm") & " " & EventCode & " z=" & Zone & " gr=" & Group & " SIA=" & SiaDataBlock & " - " & Description
        End Function
    End Class

    ''' <summary>
    ''' Raised only when the 'A' line arrives, carrying the event built from the lines before it.
    ''' </summary>
    Public Event SIAEventArrived(ByVal Evt As SiaEvent)
    Public Event AC_MessageArrived(ByVal St As String)

    ''' <summary>
    ''' Copied into each new SiaEvent when its '#' line arrives, so a change only affects events
    ''' started afterwards.
    ''' </summary>
    Public ExternalID As Long = 0
    ''' <summary>
    ''' SendCommand loops while its counter, starting at 0, is at most this value, so a command is
    ''' sent up to four times.
    ''' </summary>
    Private Const MaxRetry As Integer = 3
    Private WithEvents ObjSIA As ClassSIA
    Private myIP_Address As String
    Private myListeningPort As Long
    Friend Const myCommandPort As Long = 10005
    Private myUserCode As String
    Private myTimeout As Long
    ''' <summary>
    ''' Set to Now by the constructor so the first command logs in, and moved five minutes ahead by
    ''' each successful LoginUser.
    ''' </summary>
    Private NextLoginDate As Date
    ''' <summary>
    ''' Holds the event being assembled across separate DataArrived calls; each '#' line replaces
    ''' it.
    ''' </summary>
    Private LastEvent As New SiaEvent

    ''' <summary>
    ''' The Code argument is not used, so every index reads and writes the same user code, which the
    ''' next login then sends.
    ''' </summary>
    Default Property UserCode(ByVal Code As String)
        Get
            Return myUserCode
        End Get
        Set(ByVal Value)
            myUserCode = Value
        End Set
    End Property
    Public Sub StartListening()
        WriteDebug("GM:StartListening")
        ObjSIA.StartListening()
    End Sub
    Public Sub StopListening()
        WriteDebug("GM:StopListening")
        ObjSIA.StopListening()
    End Sub

    Public Function LoginUser() As Boolean
        WriteDebug("GM:LoginUser")
        Dim St As String = ""
        St = SendCommand("?" & myUserCode & "*1")
        ' A reply shorter than two characters cannot have both ends stripped, because Mid with a
        ' negative length throws.
        If Len(St) < 2 Then Return False
        If Mid(St, 2, Len(St) - 2) = "@AL4B15" Then
            ' A successful login defers the automatic login in SendFreeCommand and SendFreeQuery
            ' by five minutes.
            NextLoginDate = DateAdd(DateInterval.Minute, 5, Now)
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Sends the code without the "*1" suffix and with an optional timeout, and leaves
    ''' NextLoginDate as it was.
    ''' </summary>
    Public Function OneTimeLoginUser(Optional ByVal Timeout As Long = 0) As Boolean
        WriteDebug("GM:OneTimeLoginUser")
        Dim St As String = ""
        St = SendCommand("?" & myUserCode, Timeout)
        If Len(St) < 2 Then Return False
        If Mid(St, 2, Len(St) - 2) = "@AL4B15" Then
            Return True
        Else
            Return False
        End If
    End Function
    Public Function GetVersion() As String
        WriteDebug("GM:GetVersion")
        Dim St As String = ""
        St = SendFreeQuery("XVN")
        If Left(St, 4) = "XVN*" Then
            ' Text from the sixth character onward is returned, so the character after "XVN*" is
            ' skipped.
            Return Trim(Mid(St, 6))
        Else
            Return ""
        End If
    End Function
    Public Function GetTimeDate() As Date
        Dim hour As Integer
        Dim min As Integer
        Dim day As Integer
        Dim month As Integer
        Dim sec As Integer
        Dim year As Integer
        Try
            Dim St As String
            WriteDebug("GM:GetTimeDate")
            St = ""
            ' St is passed ByRef as AnswerHex, so ClassSIA fills it; the ASCII answer only gates
            ' on prefix and length 11.
            Dim ans As String = SendFreeQuery("XTD", , St)
            If Left(ans, 4) = "XTD*" And Len(ans) = 11 Then
                ' Spaces are removed so the fields sit at fixed offsets, two hex digits each
                ' except four for the year; "0E" at position 11 gives hour 14.
                St = Replace(St, " ", "")
                hour = Hex2Dec(Mid(St, 11, 2))
                min = Hex2Dec(Mid(St, 13, 2))
                day = Hex2Dec(Mid(St, 15, 2))
                month = Hex2Dec(Mid(St, 17, 2))
                year = Hex2Dec(Mid(St, 19, 4))
                sec = Hex2Dec(Mid(St, 23, 2))
                Return New Date(year, month, day, hour, min, sec)
            Else
                ' Nothing for a Date is its default value, which callers must test for rather than
                ' expecting an exception.
                Return Nothing
            End If
        Catch ex As Exception
            ' Logs the fields parsed so far, so a reply that makes New Date throw, such as month
            ' 13, can be traced.
            WriteDebug("GM:GetTimeDateException Hour=" & hour & " Min=" & min & " Day=" & day & " Month=" & month & " Year=" & year & " Sec=" & sec)
            WriteDebug("GM:GetTimeDateException " & ex.Message)
            Return Nothing
        End Try
    End Function

    Public Function ControlZone(ByVal ZoneAction As ZoneActions, ByVal ZoneID As Long) As Boolean
        WriteDebug("GM:ControlZone")
        ' ID 0 skips validation and sends the action with no zone number; the enum is appended as
        ' its number, so ControlZone(Omit, 1012) sends "CSB1012*1".
        If ZoneID = 0 Then Return SendFreeCommand("CSB*" & ZoneAction)
        If VerifyZoneID(ZoneID) = False Then Return False
        Return SendFreeCommand("CSB" & ZoneID.ToString & "*" & ZoneAction)
    End Function
    Public Function GetZoneState(ByVal ZoneID As Long) As ZoneStates
        WriteDebug("GM:GetZoneState")
        Dim St As String = ""
        ' Nothing converts to the enum's zero value, UnOmitted, so invalid IDs and failed queries
        ' return the same as an unomitted zone.
        If VerifyZoneID(ZoneID) = False Then Return Nothing

        St = SendFreeQuery("CSB" & ZoneID.ToString)
        If Left(St, 8) = "CSB" & ZoneID.ToString & "*" Then
            ' The last reply character becomes the enum value, so "1" gives Omitted.
            Return CByte(Right(St, 1))
        End If

        Return Nothing
    End Function
    Public Function GetZonePhysiscalState(ByVal ZoneID As Long) As ZonePhysicalStates
        WriteDebug("GM:GetZonePhysiscalState")
        Dim St As String = ""
        If VerifyZoneID(ZoneID) = False Then Return Nothing

        St = SendFreeQuery("XZS" & ZoneID.ToString)
        If Left(St, 8) = "XZS" & ZoneID.ToString & "*" Then
            ' The last character indexes ZonePhysicalStates, so "3" gives HighResistance.
            Return CByte(Right(St, 1))
        End If

        Return Nothing
    End Function
    Public Function GetZonesOmittedState1_256() As String
        WriteDebug("GM:GetZonesOmittedState1_256 XZS501")
        Dim St As String = ""
        Dim Result As String = ""
        St = SendFreeQuery("XZS501")
        If Mid(St, 1, 7) = "XZS501*" Then
            ' Characters 8 and 9 are decoded, characters 10 and 11 are skipped, and decoding
            ' resumes at 12; each character passes through Ascii2Hex and Binaire and is reversed
            ' before being appended.
            Result &= StrReverse(Binaire(Ascii2Hex(Mid(St, 8, 1))))
            Result &= StrReverse(Binaire(Ascii2Hex(Mid(St, 9, 1))))
            For i As Integer = 12 To Len(St)
                Result &= StrReverse(Binaire(Ascii2Hex(Mid(St, i, 1))))
            Next
        End If

        Return Result
    End Function
    Public Function GetZonesOmittedState257_512() As String
        WriteDebug("GM:GetZonesOmittedState257_512 XZS502")
        Dim St As String = ""
        Dim Result As String = ""
        St = SendFreeQuery("XZS502")
        If Mid(St, 1, 7) = "XZS502*" Then
            ' Unlike the lower range, every character after the eight-character prefix is decoded.
            For i As Integer = 8 To Len(St)
                Result &= StrReverse(Binaire(Ascii2Hex(Mid(St, i, 1))))
            Next
        End If

        Return Result
    End Function

    Public Function ControlGroup(ByVal GroupAction As GroupActions, ByVal GroupID As Long) As Boolean
        WriteDebug("GM:ControlGroup")
        ' ID 0 sends the action with no group number, so ControlGroup(PartSet, 0) sends "CSA*2".
        If GroupID = 0 Then Return SendFreeCommand("CSA*" & GroupAction)
        If VerifyGroupID(GroupID) = False Then Return False
        Return SendFreeCommand("CSA" & GroupID.ToString & "*" & GroupAction)
    End Function
    Public Function GetGroupArmState(ByVal GroupID As Long) As GroupArmStates
        WriteDebug("GM:GetGroupArmState")
        Dim St As String = ""
        If VerifyGroupID(GroupID) = False Then Return Nothing

        St = SendFreeQuery("CSA" & GroupID.ToString)
        ' Only "CSA" is checked, not the echoed ID; the last character maps to GroupArmStates, so
        ' "2" gives PartSet.
        If Left(St, 3) = "CSA" Then
            Return CByte(Right(St, 1))
        End If

        Return Nothing
    End Function
    Public Function GetAllGroupsArmState() As String
        WriteDebug("GM:GetAllGroupsArmState CSA")
        Dim St As String = ""
        Dim Result As String = ""
        St = SendFreeQuery("CSA")
        If Mid(St, 1, 4) = "CSA*" Then
            Result = Mid(St, 5)
            ' The payload after "CSA*" is kept only if it has at least eight characters and each
            ' is 0, 1 or 2; otherwise an empty string is returned.
            If Len(Result) < 8 Then
                Result = ""
            Else
                For i As Integer = 0 To Len(Result) - 1
                    If Result.Substring(i, 1) <> "0" And Result.Substring(i, 1) <> "1" And Result.Substring(i, 1) <> "2" Then
                        Result = ""
                        Exit For
                    End If
                Next
            End If
        End If

        Return Result
    End Function
    Public Function GetAllGroupsAlarmState() As String
        WriteDebug("GM:GetAllGroupsAlarmState CSA91")
        Dim St As String = ""
        Dim Result As String = ""
        St = SendFreeQuery("CSA91")
        If Mid(St, 1, 6) = "CSA91*" Then
            Result = Mid(St, 7)
            If Len(Result) < 8 Then
                Result = ""
            Else
                For i As Integer = 0 To Len(Result) - 1
                    If Result.Substring(i, 1) <> "0" And Result.Substring(i, 1) <> "1" And Result.Substring(i, 1) <> "2" Then
                        Result = ""
                        Exit For
                    End If
                Next
            End If
        End If
        Return Result
    End Function
    Public Function GetAllGroupsReadyState() As String
        WriteDebug("GM:GetAllGroupsReadyState CSA92")
        Dim St As String = ""
        Dim Result As String = ""
        St = SendFreeQuery("CSA92")
        If Mid(St, 1, 6) = "CSA92*" Then
            ' Unlike the arm and alarm queries, this payload is returned without length or
            ' character checks.
            Result = Mid(St, 7)
        End If
        Return Result
    End Function

    Public Function ControlAllOutputs(ByVal OnOff As Boolean) As Boolean
        WriteDebug("GM:ControlAllOutputs " & IIf(OnOff, "ON", "OFF"))
        ' Sends "COR*1" for on and "COR*0" for off.
        Return SendFreeCommand("COR*" & IIf(OnOff, "1", "0"))
    End Function
    Public Function GetAllOutputsState() As String
        WriteDebug("GM:GetAllOutputState ")
        Dim St As String = ""
        Dim Result As String = ""
        St = SendFreeQuery("COR1000")
        If Mid(St, 1, 8) = "COR1000*" And Len(St) > 8 Then
            ' Takes characters 9 to Len, so a 12-character reply gives four.
            For i As Integer = 1 To Len(St) - 8
                Result &= StrReverse(Binaire(Ascii2Hex(Mid(St, 8 + i, 1))))
            Next
        End If

        Return Result
    End Function


    Public Function SendFreeCommand(ByVal Command As String) As Boolean
        If Now >= NextLoginDate Then
            If Not (LoginUser) Then Return False
        End If
        Dim ans As String
        ans = SendCommand(Command)
        ' Success is judged on the raw reply beginning "@8"; command replies are not stripped the
        ' way query replies are.
        Return Left(ans, 2) = "@8"
    End Function

    Public Function SendFreeQuery(ByVal Query As String, Optional ByVal Timeout As Long = 0, Optional ByRef AnswerHex As String = "") As String
        ' Zero means the timeout given to the constructor.
        If Timeout = 0 Then Timeout = myTimeout
        If Now >= NextLoginDate Then
            ' The return type is String, so a failed login or too short a reply gives the text
            ' "False", which then fails every caller's prefix check.
            If Not (LoginUser) Then Return False
        End If
        Dim ans As String
        ans = SendCommand(Query, Timeout, AnswerHex)
        If Len(ans) <= 2 Then Return False
        ' Drops the first and last characters, so the typed helpers see only the body.
        Return Mid(ans, 2, Len(ans) - 2)
    End Function
    Private Function SendCommand(ByVal Command As String, Optional ByVal Timeout As Long = 0, Optional ByRef AnswerHex As String = "") As String
        If Timeout = 0 Then Timeout = myTimeout
        Dim St As String = ""
        Dim i As Integer
        ' Only an empty reply is retried; after four empty replies the empty string is returned.
        While St = "" And i <= MaxRetry
            St = ObjSIA.SendAsciiCommand(myIP_Address, Command, AnswerHex, Timeout)
            i += 1
        End While
        Return St
    End Function

    ''' <summary>
    ''' Accepts 1001 to 4158 where digits 2 and 3 form 0 to 15 and digit 4 is 1 to 8: 1158 passes,
    ''' 1160 fails on 16 and 1010 fails on 0.
    ''' </summary>
    Function VerifyZoneID(ByVal ZoneID As Long) As Boolean
        If ZoneID < 1001 Or ZoneID > 4158 Then Return False
        Dim I As Byte = CByte(Mid(CStr(ZoneID), 2, 2))
        Dim J As Byte = CByte(Mid(CStr(ZoneID), 4, 1))
        Return I >= 0 And I <= 15 And J >= 1 And J <= 8
    End Function
    ''' <summary>
    ''' Same digit rules as zones but the last digit must be 1 to 4, so 1015 fails.
    ''' </summary>
    Private Function VerifyOutputID(ByVal OutputID As Long) As Boolean
        If OutputID < 1001 Or OutputID > 4154 Then Return False
        Dim I As Byte = CByte(Mid(CStr(OutputID), 2, 2))
        Dim J As Byte = CByte(Mid(CStr(OutputID), 4, 1))
        Return I >= 0 And I <= 15 And J >= 1 And J <= 4
    End Function
    Private Function VerifyGroupID(ByVal GroupID As Long) As Boolean
        Return GroupID >= 1 And GroupID <= 32
    End Function

    ''' <summary>
    ''' The listening object is created here, but it only listens after StartListening is called.
    ''' </summary>
    Sub New(ByVal IP_Address As String, ByVal ListeningPort As Long, ByVal UserCode As String, ByVal Timeout As Long)
        MyBase.New()
        myIP_Address = Trim(IP_Address)
        myListeningPort = ListeningPort
        myUserCode = UserCode
        myTimeout = Timeout
        NextLoginDate = Now
        ObjSIA = New ClassSIA(CInt(ListeningPort))
    End Sub
    Private Sub ObjSIA_DataArrived(ByVal St As String) Handles ObjSIA.DataArrived
        Try
            If Mid(St, 1, 1) = "#" Then
                LastEvent = New SiaEvent
                LastEvent.ExternalID = ExternalID
                ' A non-numeric site code throws and is logged; LastEvent has already been
                ' replaced by then.
                LastEvent.SiteCode = CLng(Mid(St, 2))
            ElseIf Mid(St, 1, 1) = "A" Then
                LastEvent.Description = Trim(Mid(St, 2))
                RaiseEvent SIAEventArrived(LastEvent)
            Else
                LastEvent.SiaDataBlock = St
                ' The data block is only parsed here; the event is raised later, when the 'A' line
                ' arrives.
                AnalyseEvent(LastEvent)
            End If
        Catch ex As Exception
            WriteDebug("ObjSIA_DataArrived Exception " & St & vbCrLf & ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' A leading "N" sets NewAlarm; the rest is split on '/' and each field's first two letters
    ''' choose its target, so "Nri01/ti14:05/BA1012" gives group 1, time 14:05 today, code "BA" and
    ''' zone 1012.
    ''' </summary>
    Private Function AnalyseEvent(ByRef Evt As SiaEvent) As String
        Try
            With Evt
                .NewAlarm = Mid(.SiaDataBlock, 1, 1) = "N"
                Dim coll As Collection = ParseString(Mid(.SiaDataBlock, 2))
                For i As Integer = 1 To coll.Count
                    Dim St As String = Mid(coll(i), 1, 2)
                    Select Case St
                        ' The block carries only a time of day, so today's date on this machine is
                        ' put in front of it.
                        Case "ti" : .Time = CDate(Format(Now, "Short Date") & " " & Mid(coll(i), 3))
                        Case "ri" : .Group = CInt(Mid(coll(i), 3, 2))
                        Case "id" : .User = CInt(Mid(coll(i), 3, 3))
                        Case "pi" : .Peripheral = CInt(Mid(coll(i), 3, 3))
                        Case Else
                            .EventCode = Mid(coll(i), 1, 2)
                            .EventDescription = ObjSIA.GetEventDescription(.EventCode)
                            ' Only a six-character code field sets the zone; any other length
                            ' leaves Zone as it was.
                            If Len(coll(i)) = 6 Then .Zone = CInt(Mid(coll(i), 3, 4))
                    End Select
                Next
            End With
            Return ""
        Catch ex As Exception
            WriteDebug("AnalyseEvent Exception " & ex.ToString)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Splits on '/', keeping empty pieces between adjacent slashes; the last piece is always
    ''' added, so "a/b/c" gives three items and text with no slash gives one.
    ''' </summary>
    Private Function ParseString(ByVal St As String) As Collection
        Dim coll As New Collection
        Try
            Dim i As Integer
            Dim FirstCar As Integer
            FirstCar = InStr(St, "/")
            i = 0
            If FirstCar > 0 Then
                For j As Integer = 1 To Len(St)
                    ' i holds the position of the last slash, so each piece runs from just after
                    ' it up to the current slash.
                    If Mid(St, j, 1) = "/" Then coll.Add(Mid(St, i + 1, j - i - 1)) : i = j
                Next
            End If
            coll.Add(Mid(St, i + 1))
            Return coll
        Catch ex As Exception
            Return coll
        End Try
    End Function
    Private Sub WriteDebug(ByVal St As String)
        ' Each message goes both to the debugger output with a timestamp and to WriteDebugLog.
        OutputDebugString(CStr(Now) & " " & St & vbCrLf)
        WriteDebugLog(St)
    End Sub

    Private Sub ObjSIA_DataArrivedAC(ByVal St As String) Handles ObjSIA.DataArrivedAC
        ' Messages are trimmed before being forwarded to listeners.
        RaiseEvent AC_MessageArrived(Trim(St))
    End Sub

    Public Sub SendMsgAC(ByVal txtmsg As String)
        ObjSIA.SendMsgAC(txtmsg)
    End Sub

End Class
