''' <summary>
''' Checks that ShowDialog runs the procedure given to setStartProc on a thread other than the
''' caller's and returns DialogResult.Yes after that procedure has run.
''' </summary>
Public Class FCommonProgressTests

  <Fact>
  Public Sub ShowDialog_RunsStartProcOnWorkerAndClosesWithYes()
    Dim workerThreadId As Integer = -1
    Using progress As New FCommonProgress
      progress.setStartProc(Sub() workerThreadId = System.Threading.Thread.CurrentThread.ManagedThreadId)
      progress.SetMaximum(100)
      progress.SetStatusString("Saving")
      Assert.Equal(DialogResult.Yes, progress.ShowDialog())
    End Using
    Assert.NotEqual(-1, workerThreadId)
    Assert.NotEqual(System.Threading.Thread.CurrentThread.ManagedThreadId, workerThreadId)
  End Sub

End Class
