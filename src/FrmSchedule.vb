''' <summary>
''' Hosts one CtlSlider that fills the window; the Load handler is attached in InitializeComponent.
''' </summary>
Public Class FrmSchedule

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
End Class
