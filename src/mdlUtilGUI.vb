Module MdlUtilGUI


    Friend Function AppDoEvents() As Boolean
        Static T0 As Long
        Static Ts As Long

        Ts = CLng(DateAndTime.Timer * 1000)
        ' Pumps messages at most once every 300 ms; the static timestamps are shared by all
        ' callers. Timer starts again from 0 at midnight, which also pumps.
        If Ts - T0 > 300 Or Ts < T0 Then
            T0 = Ts
            Application.DoEvents()
            Return True
        Else
            Return False
        End If
    End Function

    Friend Function AppVersion() As String
        ' Example: "1.2 (345)"; the revision number is left out.
        Return My.Application.Info.Version.Major & "." & _
                My.Application.Info.Version.Minor & " (" & _
                My.Application.Info.Version.Build & ")"
    End Function

End Module
