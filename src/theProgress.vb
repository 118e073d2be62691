Imports System.Windows.Forms

Public Class theProgress
    Dim i As Integer = 0

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
    Private Sub theProgress_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ProgressBar1.Minimum = 0
        ProgressBar1.Maximum = 100
        ProgressBar1.Step = 10
        ' Set the initial value of the ProgressBar.
        ProgressBar1.Value = 0
        Timer1.Start()
    End Sub
    ''' <summary>
    ''' Each 75 ms tick adds 2, so the bar sweeps from 0 to 100 in 51 ticks (about 3.8 s) and then
    ''' resets. i never exceeds Maximum when assigned.
    ''' </summary>
    Public Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick

        If ProgressBar1.Value >= 100 Then
            ProgressBar1.Value = 0
            i = 0
        End If
        ProgressBar1.Value = i
        i = i + 2
    End Sub

    Private Sub ProgressBar1_Click(sender As Object, e As System.EventArgs) Handles ProgressBar1.Click

    End Sub
End Class
