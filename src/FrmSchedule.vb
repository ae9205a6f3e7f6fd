''' <summary>
''' Hosts one CtlSlider that fills the window; the Load handler is attached in InitializeComponent.
''' </summary>
Public Class FrmSchedule

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
    ''' <summary>
    ''' Sets the title as FrmOpzioniLoad does, then lists each Item of the settings as one CtlItem
    ''' with its name, its command and its next run.
    ''' </summary>
    Public Sub FrmScheduleLoad(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.Text = GetCultureString("Schedule") & " - " & GetCultureString("AppName") & " " & AppVersion()
        For Each CurrItemNode As XmlNode In GetPreferencesObj().SelectNodes("descendant::Item")
            Dim Item As New CtlItem
            Item.AddRow(New Label With {.Text = GetChildInnerText(CurrItemNode, "Name")})
            Item.AddRow(New Label With {.Text = GetChildInnerText(CurrItemNode, "Path") & " " & GetChildInnerText(CurrItemNode, "Parameters")})
            Dim LastRun As DateTime
            DateTime.TryParse(GetChildInnerText(CurrItemNode, "LastRun"), LastRun)
            Item.AddRow(New Label With {.Text = CalcNextRun(CurrItemNode, LastRun.Date)})
            ctlSlider1.AddObject(Item)
        Next
    End Sub
End Class
