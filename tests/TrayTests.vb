''' <summary>
''' Each job runs from ShowInTray, as My.MyApplication starts it, through the real tray menu, and
''' ends with its Esci item. MdlTray keeps its state in a module, so the tests run one at a time.
''' </summary>
<Collection("Tray")>
Public Class TrayTests

    ''' <summary>
    ''' Reads the non-public shared ObjTray property of MdlTray by reflection. Each test then
    ''' inspects the same NotifyIcon that ShowInTray built, or whatever icon the module holds at
    ''' that moment.
    ''' </summary>
    Private Shared Function Tray() As NotifyIcon
        Return GetType(MdlTray).GetProperty("ObjTray", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing)
    End Function

    ''' <summary>
    ''' Finds the menu item by its Name rather than its visible Text, then clicks it. Single throws
    ''' if the name is missing or appears twice, and that fails the test.
    ''' </summary>
    Private Shared Sub Click(ByVal Name As String)
        Tray().ContextMenu.MenuItems.Cast(Of MenuItem).Single(Function(M) M.Name = Name).PerformClick()
    End Sub

    ''' <summary>
    ''' Builds one Item as raw text. A LastRun of Nothing, the default Date, writes an empty
    ''' LastRun, which models a job that never ran. An empty ScheduleTime leaves out the ScheduleJob
    ''' element entirely.
    ''' </summary>
    Private Shared Function Item(ByVal Name As String, ByVal Path As String, ByVal Parameters As String, ByVal LastRun As Date, ByVal ScheduleTime As String) As String
        Item = "<Item><Name>" & Name & "</Name><Path>" & Path & "</Path><Parameters>" & Parameters & "</Parameters><LastRun>" & If(LastRun = Nothing, "", LastRun.ToString("yyyy-MM-dd")) & "</LastRun>"
        If ScheduleTime <> "" Then Item &= "<ScheduleJob><ScheduleStep>Every Num Days</ScheduleStep><ScheduleUnit>1</ScheduleUnit><ScheduleTime>" & ScheduleTime & "</ScheduleTime></ScheduleJob>"
        Item &= "</Item>"
    End Function

    ''' <summary>
    ''' Each test starts from a known configuration. Deleting the log means the asserts read only
    ''' lines written by that test's own pass.
    ''' </summary>
    Private Shared Sub WriteConfig(ByVal Items As String)
        File.WriteAllText(AppPath() & "Config.xml", "<Config>" & Items & "</Config>")
        File.Delete(AppPath() & "ScheduleLog.txt")
    End Sub

    ''' <summary>
    ''' Reads Config.xml from disk, not the in-memory preferences, so asserts see what was saved.
    ''' Returns Nothing when no item has the given Name.
    ''' </summary>
    Private Shared Function SavedItem(ByVal Name As String) As XmlNode
        Dim Doc As New XmlDocument
        Doc.Load(AppPath() & "Config.xml")
        Return Doc.SelectSingleNode("/Config/Item[Name='" & Name & "']")
    End Function

    ''' <summary>
    ''' Three cases: no file at all, a file whose root is not Config, and a valid Config. The first
    ''' two expect a fresh config stamped with the current version; the third expects its AppVersion
    ''' kept.
    ''' </summary>
    <Theory>
    <InlineData("", False)>
    <InlineData("<Other/>", False)>
    <InlineData("<?xml version=""1.0""?><Config><AppVersion>old</AppVersion></Config>", True)>
    Public Sub StartShowsTheTrayMenuAndMakesConfig(ByVal OldConfig As String, ByVal Kept As Boolean)
        File.Delete(AppPath() & "Config.xml")
        If OldConfig <> "" Then File.WriteAllText(AppPath() & "Config.xml", OldConfig)
        ShowInTray()
        Try
            Assert.Equal("Schedule-Me " & AppVersion(), Tray().Text)
            Assert.Equal({"Schedule...", "Opzioni...", "-", "Esci"}, Tray().ContextMenu.MenuItems.Cast(Of MenuItem).Select(Function(M) M.Text))
            Dim Doc As New XmlDocument
            Doc.Load(AppPath() & "Config.xml")
            Assert.Equal("Config", Doc.DocumentElement.Name)
            Assert.Equal(If(Kept, "old", AppVersion()), Doc.SelectSingleNode("/Config/AppVersion").InnerText)
        Finally
            ' Esci runs in Finally so the module state is torn down even when an assert fails. The
            ' next test can then call ShowInTray again.
            Click("MnuEsci")
        End Try
    End Sub

    <Fact>
    Public Sub StartStopsOnAConfigItCannotReadAndLeavesIt()
        ' Truncated XML that cannot be parsed.
        File.WriteAllText(AppPath() & "Config.xml", "<Config><Item>")
        Assert.ThrowsAny(Of XmlException)(Sub() ShowInTray())
        ' Nothing closed the icon when ShowInTray threw, so the test hides it to leave no visible
        ' icon behind.
        Tray().Visible = False
        Assert.Equal("<Config><Item>", File.ReadAllText(AppPath() & "Config.xml"))
    End Sub

    <Fact>
    Public Sub PassLaunchesDueItemsAndLogsThoseThatFail()
        Dim Touched As String = AppPath() & "touched"
        File.Delete(Touched)
        File.Delete(Touched & "2")
        File.Delete(Touched & "3")
        ' Each touch writes its own marker file, so a file's existence shows which item launched.
        ' Later and Default share a marker that should stay absent.
        WriteConfig(Item("New", "/usr/bin/touch", Touched & "3", Nothing, "00:00") &
                    Item("Due", "/usr/bin/touch", Touched, Today.AddDays(-2), "00:00") &
                    Item("Broken", "/nonexistent/prog", "", Today.AddDays(-2), "00:00") &
                    Item("Later", "/usr/bin/touch", Touched & "2", Today, "00:00") &
                    Item("Default", "/usr/bin/touch", Touched & "2", Today, ""))
        ShowInTray()
        ' The failed launch shows a modal box; this timer closes it, as a user would.
        Dim Boxes As Integer = 0
        ' A WinForms timer ticks on the UI thread only while messages are pumped, which the
        ' DoEvents loop below does.
        Dim Closer As New Timer With {.Interval = 200, .Enabled = True}
        AddHandler Closer.Tick, Sub()
                                    ' ToList copies the forms before closing any, since Close
                                    ' changes OpenForms during enumeration.
                                    For Each Box As Form In Application.OpenForms.Cast(Of Form).Where(Function(F) F.GetType.Name = "MessageBoxForm").ToList
                                        Boxes += 1
                                        Box.Close()
                                    Next
                                End Sub
        Try
            Dim Limit As Date = Now.AddSeconds(45)
            ' And binds tighter than Or. The loop therefore ends when a box was seen and both
            ' markers exist, or after 45 seconds.
            Do Until Boxes > 0 And File.Exists(Touched) And File.Exists(Touched & "3") Or Now > Limit
                Application.DoEvents()
                Threading.Thread.Sleep(50)
            Loop
            ' Exactly one box means only Broken failed to launch.
            Assert.Equal(1, Boxes)
            Assert.True(File.Exists(Touched))
            Assert.True(File.Exists(Touched & "3"))
            Dim Log As String = File.ReadAllText(AppPath() & "ScheduleLog.txt")
            Assert.Contains(" - Schedule Due (" & Tray().Text & ")", Log)
            Assert.Contains(" - Lancio /usr/bin/touch " & Touched, Log)
            Assert.Contains(" - " & GetCultureString("ScheduleSuccess"), Log)
            Assert.Contains(" - " & GetCultureString("ErrLancio") & " Broken", Log)
            Assert.DoesNotContain("Later", Log)
            Assert.False(File.Exists(Touched & "2"))

            ' Launched items, including New with no previous run, get today's date. Broken keeps
            ' its old date, so a failed launch does not advance LastRun.
            Assert.Equal(Today, CDate(SavedItem("Due")("LastRun").InnerText))
            Assert.Equal(Today, CDate(SavedItem("New")("LastRun").InnerText))
            Assert.Equal(Today.AddDays(-2).ToString("yyyy-MM-dd"), SavedItem("Broken")("LastRun").InnerText)
            Assert.Equal(Today.ToString("yyyy-MM-dd"), SavedItem("Later")("LastRun").InnerText)
            ' Default was written without a ScheduleJob and comes back with a 13:00 time, so
            ' loading or saving fills in that schedule.
            Assert.Equal("13:00", SavedItem("Default").SelectSingleNode("ScheduleJob/ScheduleTime").InnerText)
        Finally
            Closer.Dispose()
            Click("MnuEsci")
        End Try
    End Sub

    <Fact>
    Public Sub ScheduleWindowListsEachItemWithItsNextRunEachTimeItOpens()
        WriteConfig(Item("First", "/bin/true", "a b", Today.AddDays(-1), "13:00") &
                    Item("Second", "/bin/false", "", Today, "08:30") &
                    Item("New", "/bin/true", "", Nothing, "13:00"))
        ShowInTray()
        Try
            ' The window is opened twice to show it is rebuilt from the config each time rather
            ' than left stale.
            For Each Opening As Integer In {1, 2}
                Click("MnuSchedule")
                Dim Frm As FrmSchedule = Application.OpenForms.OfType(Of FrmSchedule).Single
                Assert.Equal("Schedule - Schedule-Me " & AppVersion(), Frm.Text)
                ' Slider rows are indexed from 1. Columns 1 to 3 hold the name, the path and
                ' parameters joined by a space, and the next run.
                Dim Slider As CtlSlider = Frm.Controls(0)
                Assert.Equal(3, Slider.RowCount)
                Dim Rows = Function(Row As CtlItem) {Row(1).Text, Row(2).Text, Row(3).Text}
                ' First last ran yesterday with unit 1. One step gives today, plus 13 hours.
                ' Second ran today, so its next run is tomorrow at 08:30. New, with no LastRun,
                ' shows today at 13:00.
                Assert.Equal({"First", "/bin/true a b", Today.AddHours(13).ToString}, Rows(Slider(1)))
                Assert.Equal({"Second", "/bin/false ", Today.AddDays(1).AddHours(8.5).ToString}, Rows(Slider(2)))
                Assert.Equal({"New", "/bin/true ", Today.AddHours(13).ToString}, Rows(Slider(3)))
                Frm.Close()
            Next
        Finally
            Click("MnuEsci")
        End Try
    End Sub

    <Fact>
    Public Sub OptionsWindowOpensFromTheMenuWithItsTitle()
        WriteConfig("")
        ShowInTray()
        Try
            Click("MnuOpzioni")
            Assert.Equal("Opzioni - Schedule-Me " & AppVersion(), Application.OpenForms.OfType(Of FrmOpzioni).Single.Text)
        Finally
            Click("MnuEsci")
        End Try
    End Sub

    <Fact>
    Public Sub ExitSavesConfigAndClosesTrayAndWindows()
        WriteConfig(Item("Kept", "/bin/true", "", Today, "13:00"))
        ShowInTray()
        ' Only the in-memory preferences change here, so reading "changed" back from disk proves
        ' Esci saved them.
        SetChildInnerText(GetPreferencesObj().SelectSingleNode("/Config/Item"), "LastRun", "changed")
        Dim Icon As NotifyIcon = Tray()
        ' Opzioni is left open so Esci must close it too.
        Click("MnuOpzioni")
        Click("MnuEsci")
        Assert.False(Icon.Visible)
        Assert.Empty(Application.OpenForms.OfType(Of FrmOpzioni))
        Assert.Equal("changed", SavedItem("Kept")("LastRun").InnerText)
    End Sub

    ''' <summary>
    ''' CalcCurrentRun steps by ScheduleUnit days at least once, until the date is today or later,
    ''' then adds ScheduleTime; an unreadable ScheduleTime gives midnight, and a ScheduleUnit
    ''' below 1 counts as 1.
    ''' </summary>
    <Fact>
    Public Sub CurrentRunStepsPastTodayAndAddsTheTime()
        Dim Doc As New XmlDocument
        Doc.LoadXml("<Item><ScheduleJob><ScheduleUnit>3</ScheduleUnit><ScheduleTime>13:00</ScheduleTime></ScheduleJob></Item>")
        ' From four days ago in steps of 3 days: minus 1 is still before today, plus 2 is not,
        ' giving today plus 2 days at 13:00. Starting from today still takes one step, giving
        ' today plus 3 days.
        Assert.Equal(Today.AddDays(2).AddHours(13), CalcCurrentRun(Doc.DocumentElement, Today.AddDays(-4)))
        Assert.Equal(Today.AddDays(3).AddHours(13), CalcCurrentRun(Doc.DocumentElement, Today))
        Doc.SelectSingleNode("//ScheduleTime").InnerText = "never"
        Assert.Equal(Today.AddDays(3), CalcCurrentRun(Doc.DocumentElement, Today))
        Doc.SelectSingleNode("//ScheduleUnit").InnerText = "0"
        ' A unit of 0 steps by one day: minus 3, minus 2, minus 1, then today, which stops the
        ' loop. The ScheduleTime "never" adds nothing, so the result is midnight today.
        Assert.Equal(Today, CalcCurrentRun(Doc.DocumentElement, Today.AddDays(-4)))
    End Sub

End Class
