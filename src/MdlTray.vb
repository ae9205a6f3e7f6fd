' Runs the program as a tray icon whose menu opens the schedule and options forms or exits, and
' launches scheduled commands. ShowInTray must run first: it builds the icon, loads Config.xml
' into PreferencesObj and only then starts a 30-second timer, because the other routines use those
' objects. On each tick every Item element of the configuration is checked, and an Item whose run
' time has passed is started with Shell. Its LastRun is then moved to that run time and the
' attempt is appended to ScheduleLog.txt. The configuration is saved after a successful launch and
' on exit, and GetPreferencesObj shares the same document with other code.
Imports System.Xml
Imports System.IO

Public Module MdlTray

    Dim WithEvents ObjTray As NotifyIcon
	Dim WithEvents CheckTimer As Timer
''' <summary>
''' Each form is kept here and shown again on later menu clicks; a new one is built only when none
''' exists or the previous one was disposed by closing.
''' </summary>
Dim PrvFrmOpzioni As FrmOpzioni
	Dim PrvFrmSchedule As FrmSchedule
	''' <summary>
	''' The scheduler changes LastRun and may add ScheduleJob elements in this document; those
	''' changes reach Config.xml only when a tick saves or the program exits.
	''' </summary>
	Dim PreferencesObj As XmlDocument

	Friend Sub ShowInTray()
		InitCulture("Schedule_Me.ResStringheIta.resources", "Schedule_Me.ResGrafica.resources")
		PrvFrmOpzioni = Nothing
        PrvFrmSchedule = Nothing
		ObjTray = New NotifyIcon
		Dim MenuItem As MenuItem
		With ObjTray
			.Icon = ResGrafica.GetObject("ImgTray")
			.Text = GetCultureString("AppName") & " " & AppVersion()
			.ContextMenu = New ContextMenu
			MenuItem = New MenuItem(GetCultureString("Schedule") & "...")
			MenuItem.Name = "MnuSchedule"
			MenuItem.DefaultItem = True
			AddHandler MenuItem.Click, AddressOf TrayMenuEvent
			.ContextMenu.MenuItems.Add(MenuItem)
			MenuItem = New MenuItem(GetCultureString("Opzioni") & "...")
			MenuItem.Name = "MnuOpzioni"
			AddHandler MenuItem.Click, AddressOf TrayMenuEvent
			.ContextMenu.MenuItems.Add(MenuItem)
            ' A caption of a single hyphen makes a separator line in the menu.
            .ContextMenu.MenuItems.Add("-")
			MenuItem = New MenuItem(GetCultureString("Esci"))
			MenuItem.Name = "MnuEsci"
			AddHandler MenuItem.Click, AddressOf TrayMenuEvent
			.ContextMenu.MenuItems.Add(MenuItem)
			.Visible = True
		End With

        ' Loaded before the timer is created, because each tick reads PreferencesObj.
        PreferencesObj = OpenXML(AppPath() & "Config.xml")

		CheckTimer = New Timer
		With CheckTimer
			' The timer stays off until the handler is attached, and the first check runs about 30
			' seconds after start, not at once.
			.Enabled = False
			.Interval = 30000 ' 30 secondi
            AddHandler CheckTimer.Tick, AddressOf CheckTimer_Tick
            .Enabled = True
		End With
	End Sub

    ''' <summary>
    ''' The timer is stopped before saving so that no later tick can change the document after it is
    ''' written.
    ''' </summary>
    Private Sub AppExit()
        CheckTimer.Enabled = False
        CheckTimer.Dispose()
        PreferencesObj.Save(AppPath() & "Config.xml")
        PreferencesObj = Nothing

        ObjTray.ContextMenu.Dispose()

        If Not PrvFrmOpzioni Is Nothing Then If Not PrvFrmOpzioni.IsDisposed Then PrvFrmOpzioni.Dispose()
        If Not PrvFrmSchedule Is Nothing Then If Not PrvFrmSchedule.IsDisposed Then PrvFrmSchedule.Dispose()
    End Sub

    Friend Sub TrayMenuEvent(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim TargetName As String
        TargetName = CType(sender, MenuItem).Name
        If TargetName = "MnuEsci" Then
            AppExit()
            ' The icon is hidden before Application.Exit so it does not linger in the tray.
            ObjTray.Visible = False
            Application.Exit()
        ElseIf TargetName = "MnuOpzioni" Then
            If PrvFrmOpzioni Is Nothing Then PrvFrmOpzioni = New FrmOpzioni
            If PrvFrmOpzioni.IsDisposed Then PrvFrmOpzioni = New FrmOpzioni
            PrvFrmOpzioni.Show()
        ElseIf TargetName = "MnuSchedule" Then
            If PrvFrmSchedule Is Nothing Then PrvFrmSchedule = New FrmSchedule
            If PrvFrmSchedule.IsDisposed Then PrvFrmSchedule = New FrmSchedule
            PrvFrmSchedule.Show()
        End If
    End Sub

    Private Sub CheckTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs)
        ' The timer is off during the check so that launches, message boxes and the schedule loop
        ' cannot start a second, overlapping check.
        CheckTimer.Enabled = False
        If LaunchExpired() Then PreferencesObj.Save(AppPath() & "Config.xml")
		CheckTimer.Enabled = True

	End Sub

	Friend Function GetPreferencesObj() As XmlDocument
		Return PreferencesObj
    End Function

    ''' <summary>
    ''' Returns True when at least one Item was launched. While scanning, the tray shows a separate
    ''' icon, which is restored at the end.
    ''' </summary>
    Private Function LaunchExpired() As Boolean

        ObjTray.Icon = ResGrafica.GetObject("ImgTrayCheck")

        Dim BufLog As String

        Dim NodeList As XmlNodeList
        Dim FileStr As FileStream

        Dim NextRun As DateTime
        Dim LastRun As DateTime
        LaunchExpired = False

        NodeList = PreferencesObj.SelectNodes("descendant::Item")
        For Each CurrItemNode As XmlNode In NodeList

            BufLog = ""

            ' Only the date of LastRun is used. The time of day always comes from ScheduleTime. A
            ' missing or unreadable LastRun yields DateTime.MinValue, as for an Item never run.
            DateTime.TryParse(GetChildInnerText(CurrItemNode, "LastRun"), LastRun)
            ' Example: LastRun 4 March 13:00, a one-day interval and now 5 March 14:00: counting
            ' from 4 March reaches 5 March and 13:00 is added, so NextRun 5 March 13:00 is past
            ' and the Item runs. However many runs were missed, only one launch follows, because
            ' the computed date is never before today.
            NextRun = CalcCurrentRun(CurrItemNode, LastRun.Date)

            If NextRun < Now() Then

                BufLog = Now() & " - " & GetCultureString("Schedule") & " " & GetChildInnerText(CurrItemNode, "Name") & " (" & ObjTray.Text & ")" & vbNewLine
                BufLog = BufLog & Now() & " - " & GetCultureString("Lancio") & " " & GetChildInnerText(CurrItemNode, "Path") & " " & GetChildInnerText(CurrItemNode, "Parameters") & vbNewLine

                Try
                    ' The command line is Path and Parameters joined with one space; NormalNoFocus
                    ' opens the program in a normal window without taking the focus.
                    Shell(GetChildInnerText(CurrItemNode, "Path") & " " & GetChildInnerText(CurrItemNode, "Parameters"), AppWinStyle.NormalNoFocus)

                    ' LastRun gets the scheduled time rather than the moment of launch, so the
                    ' next due date counts from the planned date. On failure LastRun stays as it
                    ' was, so the Item is tried again on the next tick, with another message box.
                    SetChildInnerText(CurrItemNode, "LastRun", NextRun.ToString)

                    LaunchExpired = True
                    BufLog = BufLog & Now() & " - " & GetCultureString("ScheduleSuccess") & vbNewLine & vbNewLine

                Catch Err As Exception
                    BufLog = BufLog & Now() & " - " & GetCultureString("ErrLancio") & " " & GetChildInnerText(CurrItemNode, "Name") & vbNewLine & vbNewLine
                    MessageBox.Show(GetCultureString("ErrLancio") & " " & GetChildInnerText(CurrItemNode, "Name"))

                End Try

            End If

            ' Log lines are written for each Item that was due, whether its launch worked or not.
            If BufLog <> "" Then
                FileStr = FOpen(AppPath() & "ScheduleLog.txt", False, True, False)
                FWrite(FileStr, BufLog)
                FileStr.Close()
            End If

        Next

        ObjTray.Icon = ResGrafica.GetObject("ImgTray")

    End Function

    ''' <summary>
    ''' Adds the day interval at least once, then repeats until the date is today or later, then
    ''' adds ScheduleTime. Example: LastRun 1 March, interval 3, today 5 March gives 4 March, then 7
    ''' March, and with 13:00 the result is 7 March 13:00. The interval is at least 1 day, so the
    ''' loop always reaches today.
    ''' </summary>
    Friend Function CalcCurrentRun(ByVal Nodo As XmlNode, ByVal StartDate As DateTime) As DateTime
        Dim StartTime As DateTime
        Do
            StartDate = StartDate.AddDays(GetScheduleDayInterval(Nodo))
            AppDoEvents()
        Loop Until StartDate.Date >= Now.Date
        StartTime = GetScheduleDayTime(Nodo)
        ' StartDate is at midnight when called from LaunchExpired, which passes LastRun.Date, so
        ' only the hour and minute of ScheduleTime are added and seconds are dropped.
        ' GetScheduleDayInterval has already run in the loop, so a ScheduleJob exists when
        ' GetScheduleDayTime reads it.
        StartDate = StartDate.AddHours(StartTime.Hour)
        StartDate = StartDate.AddMinutes(StartTime.Minute)
        CalcCurrentRun = StartDate
    End Function

    Friend Function CalcNextRun(ByVal Nodo As XmlNode, ByVal StartDate As DateTime) As DateTime
        StartDate = CalcCurrentRun(Nodo, StartDate)
        If StartDate.Date < Now.Date Then StartDate = StartDate.AddDays(GetScheduleDayInterval(Nodo))

        CalcNextRun = StartDate
    End Function

    Private Function GetScheduleDayInterval(ByVal Nodo As XmlNode) As Integer

        Dim JobNode As XmlNode
        ' An Item without a ScheduleJob child gets a default one appended in PreferencesObj, every
        ' 1 day at 13:00, which stays in the document and is saved with it. ScheduleStep is
        ' written but not read here.
        JobNode = Nodo.SelectNodes("ScheduleJob").Item(0)
        If JobNode Is Nothing Then
            JobNode = PreferencesObj.CreateNode(XmlNodeType.Element, "ScheduleJob", "")
            Dim BufNode As XmlNode
            BufNode = PreferencesObj.CreateNode(XmlNodeType.Element, "ScheduleStep", "")
            BufNode.InnerText = "Every Num Days"
            JobNode.AppendChild(BufNode)
            BufNode = PreferencesObj.CreateNode(XmlNodeType.Element, "ScheduleUnit", "")
            BufNode.InnerText = "1"
            JobNode.AppendChild(BufNode)
            BufNode = PreferencesObj.CreateNode(XmlNodeType.Element, "ScheduleTime", "")
            BufNode.InnerText = "13:00"
            JobNode.AppendChild(BufNode)
            Nodo.AppendChild(JobNode)
        End If

		Dim RetValue As Integer
		' A ScheduleUnit that is not a whole number of at least 1 counts as 1 day, as in the
		' default ScheduleJob.
		If Not Integer.TryParse(GetChildInnerText(JobNode, "ScheduleUnit"), RetValue) Or RetValue < 1 Then RetValue = 1
		Return RetValue
	End Function

    Private Function GetScheduleDayTime(ByVal Nodo As XmlNode) As DateTime

        Dim JobNode As XmlNode
        JobNode = Nodo.SelectNodes("ScheduleJob").Item(0)
        ' With no ScheduleJob, or an unreadable ScheduleTime, the result is DateTime.MinValue,
        ' whose hour and minute are both 0, so the run falls at midnight.
        If JobNode Is Nothing Then Return DateTime.MinValue
        DateTime.TryParse(GetChildInnerText(JobNode, "ScheduleTime"), GetScheduleDayTime)

    End Function

End Module
