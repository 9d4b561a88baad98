' Shows a progress dialog whose bar fills on a 10 ms timer while an optional start procedure runs
' on a separate thread. Once the bar is full and that thread has ended, the dialog closes with
' DialogResult.Yes. Load reads both the start procedure and the maximum, so setStartProc and
' SetMaximum must be called before the form loads.
Namespace GUI.Common
Public Class FCommonProgress

  Public Delegate Sub ProgressStart()
  Private startDelegate As ProgressStart
  Private myThread As System.Threading.Thread
  Private myMaximum As Integer = 1000

  Public Sub setStartProc(ByVal _proc As ProgressStart)
    startDelegate = _proc
  End Sub

  Private Sub FCommonProgress_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
    If e.Alt AndAlso e.KeyCode = Windows.Forms.Keys.F4 Then
      e.Handled = True
    End If
  End Sub

  Public Sub SetStatusString(ByVal _text As String)
    lblDescription.Text = _text
  End Sub


  Private Sub FCommonProgress_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
    Me.ProgressBar1.Maximum = myMaximum
    Me.Timer1.Interval = 10
    Me.Timer1.Start()
    If startDelegate IsNot Nothing Then
      myThread = New System.Threading.Thread(AddressOf executeStart)
      myThread.Start()
    End If
  End Sub

  Public Sub SetMaximum(ByVal _Maximum As Integer)
    myMaximum = _Maximum
  End Sub

  Private Sub executeStart()
    ' This runs off the UI thread, so the delegate must marshal any control updates through
    ' Invoke.
    Me.startDelegate.Invoke()
  End Sub

  Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
    If Me.ProgressBar1.Value < Me.ProgressBar1.Maximum Then
      ' Math.Min keeps Value within Maximum. With Maximum 1005 and Value 1000, the bar steps to
      ' 1005, not 1010.
      Me.ProgressBar1.Value = Math.Min(Me.ProgressBar1.Value + 10, Me.ProgressBar1.Maximum)
    Else
      If Me.myThread Is Nothing OrElse Me.myThread.IsAlive = False Then
        Me.DialogResult = Windows.Forms.DialogResult.Yes
        Me.Close()
      End If
    End If
  End Sub
End Class

End Namespace
