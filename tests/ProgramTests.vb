''' <summary>
''' Each program's Form1, run as the program runs it, against the PLC stand-in.
''' </summary>
Public Class ProgramTests

    ''' <summary>
    ''' Runs the form with Application.Run on a thread of its own and takes the steps one by one on that
    ''' thread as a timer ticks, each step until it returns True; returns how many were taken in ten seconds.
    ''' </summary>
    Private Shared Function Run(ByVal form As Form, ByVal ParamArray steps As Func(Of Boolean)()) As Integer
        ' Written only by the timer handler on the form's thread and read here after Join returns.
        Dim taken As Integer = 0
        Dim ui As New Thread(
            Sub()
                Dim timer As New System.Windows.Forms.Timer()
                Dim deadline As DateTime = DateTime.Now.AddSeconds(10)
                timer.Interval = 20
                AddHandler timer.Tick,
                    Sub()
                        ' A step that returns False is retried on the next tick, 20 ms later; only
                        ' True moves on to the next step.
                        If steps(taken)() Then taken += 1
                        ' Once every step is taken the timer stops but the form stays open, so the
                        ' last step must close it or Join fails; past the deadline the form is
                        ' closed and fewer steps are counted.
                        If taken = steps.Length Then
                            timer.Stop()
                        ElseIf DateTime.Now > deadline Then
                            timer.Stop()
                            form.Close()
                        End If
                    End Sub
                timer.Start()
                Application.Run(form)
            End Sub)
        ' Windows Forms needs a single-threaded apartment.
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        ' Fifteen seconds leaves five beyond the handler's ten-second deadline for the form to
        ' close.
        Assert.True(ui.Join(15000))
        Return taken
    End Function

    Private Shared Function Click(ByVal form As Form, ByVal name As String) As Boolean
        ' Returning True lets a click end an AndAlso chain and complete its step.
        CType(form.Controls(name), Button).PerformClick()
        Return True
    End Function

    Private Shared Function Texts(ByVal form As Form, ByVal ParamArray names As String()) As String()
        Return names.Select(Function(name) form.Controls(name).Text).ToArray()
    End Function

    <Fact>
    Public Sub TestSinLabelsShowTheSignedValuesAndExitEndsIt()
        Using New Plc("")
            Dim form As New testSin.Form1()
            Dim shown As String() = Nothing
            Dim taken As Integer = Run(form,
                Function()
                    shown = Texts(form, "Label5", "Label1", "Label2", "Label3", "Label4")
                    ' Polls until a negative sine shows, so the five labels are read together on
                    ' one tick.
                    Return shown(1).StartsWith("Sin : -")
                End Function,
                Function() Click(form, "Button1"))

            Assert.Equal(2, taken)
            ' Substring(4) drops "X : "; e.g. x = 376 gives angle 0.8 of a turn, so Sin -95, Cos
            ' 31, Sin2 -59, Cos2 -81.
            Dim x As Integer = CInt(shown(0).Substring(4))
            Dim angle As Double = 2 * Math.PI * x / 470
            Assert.Equal({"X : " & x,
                          "Sin : " & CInt(Math.Round(100 * Math.Sin(angle))),
                          "Cos : " & CInt(Math.Round(100 * Math.Cos(angle))),
                          "Sin2 : " & CInt(Math.Round(100 * Math.Sin(2 * angle))),
                          "Cos2 : " & CInt(Math.Round(100 * Math.Cos(2 * angle)))}, shown)
        End Using
    End Sub

    <Fact>
    Public Sub Exam2CoilButtonSwitchesItsCoilOnTheDevice()
        ' 0xA5 is 165, bits 10100101; CheckBox1 shows the highest bit.
        Using New Plc("--coils 0xA5")
            Dim form As New Exam2.Form1()
            Dim boxes As Func(Of String) =
                Function() String.Concat(Enumerable.Range(1, 8).Select(
                    Function(i) If(CType(form.Controls("CheckBox" & i), CheckBox).Checked, "1", "0")))
            ' Button1 must clear the highest coil, turning 165 into 37 (00100101); Button9 then
            ' ends the run.
            Dim taken As Integer = Run(form,
                Function() form.Controls("Label4").Text = "165" AndAlso boxes() = "10100101" AndAlso Click(form, "Button1"),
                Function() form.Controls("Label4").Text = "37" AndAlso boxes() = "00100101" AndAlso Click(form, "Button9"))

            Assert.Equal(2, taken)
        End Using
    End Sub
End Class
