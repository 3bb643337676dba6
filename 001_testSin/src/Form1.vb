''' <summary>
''' Shows five signed values from ModProControl1 as labels and plots the last four as coloured
''' traces against the first. Form1_Load starts automatic word reads, which raise WordDataReceived.
''' The handler converts each word and draws a segment from the previous sample in oldData to the
''' current one. When X falls, the form is cleared and a new sweep begins.
''' </summary>
Public Class Form1

    ''' <summary>
    ''' When True, the next sample only seeds oldData and is not joined to an earlier point.
    ''' </summary>
    Private newSweep As Boolean = True
    Private oldData(5) As Integer

    Public Shared Sub Main()
        System.Windows.Forms.Application.Run(My.Forms.Form1)
    End Sub


    Private Sub ModProControl1_WordDataReceived(ByVal e As ModProComponent.ModProEventArgs) Handles ModProControl1.WordDataReceived

        Dim graphic As Graphics = Me.CreateGraphics()

        Dim ListData As Collections.ArrayList = e.GetDatas()

        Dim reading(5) As Integer
        Dim iLoop As Integer

        For iLoop = 0 To 4
            Dim word As Integer = Convert.ToInt32(ListData(iLoop))
            ' Reads each word as a 16-bit two's-complement value: 65535 becomes -1 and 32768
            ' becomes -32768, while 32767 is kept.
            reading(iLoop) = CInt(IIf(word > 32767, word - 65536, word))
        Next


        Label5.Text = "X : " + reading(0).ToString
        Label1.Text = "Sin : " + reading(1).ToString
        Label2.Text = "Cos : " + reading(2).ToString
        Label3.Text = "Sin2 : " + reading(3).ToString
        Label4.Text = "Cos2 : " + reading(4).ToString

        If newSweep = True Then

            For iLoop = 0 To 4
                oldData(iLoop) = reading(iLoop)
            Next

            newSweep = False
            Me.Invalidate()
        End If

        ' An X smaller than the previous sample's means the sweep has wrapped, so the traces are
        ' erased and the next sample starts afresh.
        If oldData(0) > reading(0) Then

            Me.Invalidate()
            newSweep = True

        Else
            Dim penColor(3) As Color
            penColor(0) = Color.Red
            penColor(1) = Color.Blue
            penColor(2) = Color.Lime
            penColor(3) = Color.Yellow

            For iLoop = 1 To 4
                Dim pen As New Pen(penColor(iLoop - 1), 1)
                ' Points are shifted 10 pixels right and 110 down, so a reading of 0 sits at y =
                ' 110 and positive values go downward.
                graphic.DrawLine(pen, 10 + oldData(0), 110 + oldData(iLoop), 10 + reading(0), 110 + reading(iLoop))
                pen.Dispose()
            Next

        End If


        ' The current sample becomes the start of the next segment.
        For iLoop = 0 To 4
            oldData(iLoop) = reading(iLoop)
        Next

        graphic.Dispose()
    End Sub

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ModProControl1.InitialIzeModProS()
        ModProControl1.AutoWordRead(1, 1, 28672, 5)
    End Sub

    Private Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button1.Click
        ModProControl1.Close()
        System.Windows.Forms.Application.Exit()
    End Sub

    Private Sub Form1_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        ModProControl1.Close()
    End Sub
End Class
