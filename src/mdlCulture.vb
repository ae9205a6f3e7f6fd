''' <summary>
''' Loads string and image resource sets from resources embedded in the running assembly, and uses
''' the string set to translate control captions. InitCulture must run before ReplaceCulture or
''' GetCultureString, because both read ResStringhe without a check. ReplaceCulture swaps each $key$
''' token in a control's Text for its resource string. It then lets the control localize itself
''' through LoadCulture or, if that call fails, recurses into the control's children.
''' </summary>
Module MdlCulture

    Friend ResGrafica As Resources.ResourceSet
    Dim ResStringhe As Resources.ResourceSet

    Friend Sub InitCulture(ByVal ResStringheName As String, _
                          ByVal ResGraficaName As String)

        ' An empty name skips that set, while a missing or unreadable resource ends the whole
        ' process after the message.
        If ResStringheName <> "" Then
            Try
                ResStringhe = New Resources.ResourceSet _
                  (Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(ResStringheName))
            Catch
                MessageBox.Show("Errore Nel Caricamento delle Risorse Stringhe")
                Application.Exit()
                End
            End Try
        End If


        If ResGraficaName <> "" Then
            Try
                ResGrafica = New Resources.ResourceSet _
                  (Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(ResGraficaName))

            Catch
                MessageBox.Show("Errore Nel Caricamento delle Risorse Grafiche")
                Application.Exit()
                End
            End Try
        End If

    End Sub


    Friend Sub ReplaceCulture(ByVal ObjContainer As Windows.Forms.Control.ControlCollection)
        For Each ctrl In ObjContainer
            Try
                Dim ControlText As String = CType(ctrl, Windows.Forms.Control).Text
                Dim Count As Byte = 0
                Dim Pos As Integer = InStr(1, ControlText, "$")
                While Pos > 0
                    Dim Pos2 As Integer = InStr(Pos + 1, ControlText, "$")
                    If Pos2 > Pos Then
                        ' A key that is not in the set makes ToString fail, so the catch below
                        ' leaves this control's Text unchanged. Example: "$Ok$ now" with Ok =
                        ' "Conferma" becomes "Conferma now".
                        Dim StRes As String = ResStringhe.GetObject(Mid(ControlText, Pos + 1, Pos2 - Pos - 1)).ToString
                        If StRes.Length = 0 Then StRes = Mid(ControlText, Pos, Pos2 - Pos + 1)

                        ControlText = Left(ControlText, Pos - 1) & _
                                      StRes & _
                                      Mid(ControlText, Pos2 + 1)

                    End If
                    Pos = InStr(1, ControlText, "$", CompareMethod.Text)
                    Count += 1
                    ' A lone $, or a token kept because its resource is empty, is found again on
                    ' every pass, so this cap ends the loop and keeps the Byte counter below 255.
                    If Count > 253 Then Pos = 0
                End While

                CType(ctrl, Windows.Forms.Control).Text = ControlText
            Catch
            End Try


            Try
                ' Late-bound call; a control without LoadCulture throws, and its child controls
                ' are scanned instead.
                ctrl.LoadCulture()
            Catch
                Try
                    ReplaceCulture(CType(ctrl, Windows.Forms.Control).Controls)
                Catch
                End Try
            End Try
        Next

    End Sub

    ''' <summary>
    ''' Returns an empty string when the key is absent.
    ''' </summary>
    Friend Function GetCultureString(ByVal StName As String) As String
        If ResStringhe.GetObject(StName) Is Nothing Then Return ""

        Return ResStringhe.GetObject(StName).ToString
    End Function

End Module
