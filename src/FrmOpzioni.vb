Public Class FrmOpzioni
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
    ''' <summary>
    ''' Replaces the designer title with the Opzioni and AppName strings followed by AppVersion.
    ''' </summary>
    Public Sub FrmOpzioniLoad(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.Text = GetCultureString("Opzioni") & " - " & GetCultureString("AppName") & " " & AppVersion()
    End Sub

End Class
