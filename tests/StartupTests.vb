Imports System.Windows.Forms

' The forms share one display, and the start uses the real default token path.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class StartupTests
    <Fact>
    Public Sub GateRefusesACloseItDidNotStart()
        Using gate As New StartupChecklistGateForm(Nothing, Nothing, Nothing)
            gate.Show()
            gate.Close()
            Assert.True(gate.Visible)
            gate.CloseChecklistWindowSafe()
            Assert.False(gate.Visible)
        End Using
    End Sub
End Class
