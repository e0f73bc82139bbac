''' <summary>
''' Runs the program's entry point on a background STA thread, waits for its DotNetRequiredForm to
''' show, reads each control's text on the form's own thread, then closes the form and expects the
''' entry point to return within ten seconds.
''' </summary>
Public Class ProgramStartTests

    <Fact>
    Public Sub ProgramShowsTheFormWithBothLinksAndEndsWhenItCloses()
        Dim program = GetType(DotNetRequiredForm).Assembly
        Dim mainThread As New Thread(Sub() program.EntryPoint.Invoke(Nothing, New Object() {New String() {}}))
        mainThread.SetApartmentState(ApartmentState.STA)
        ' As a background thread, a form that never closes cannot keep the test process alive
        ' after the Join fails.
        mainThread.IsBackground = True
        mainThread.Start()

        Dim form As Form = Nothing
        ' 200 polls of 50 ms allow about ten seconds.
        For i = 1 To 200
            form = Application.OpenForms.OfType(Of DotNetRequiredForm)().FirstOrDefault()
            If form IsNot Nothing AndAlso form.Visible Then Exit For
            Thread.Sleep(50)
        Next
        Assert.NotNull(form)

        ' Under Mono an Invoke may run while the Load handler is still setting the texts.
        Dim texts As Dictionary(Of String, String) = Nothing
        For i = 1 To 200
            ' Reads through form.Invoke because the controls belong to the program's thread.
            texts = CType(form.Invoke(Function() form.Controls.Cast(Of Control)().ToDictionary(Function(c) c.Name, Function(c) c.Text)), Dictionary(Of String, String))
            If texts.Values.All(Function(t) t <> "") Then Exit For
            Thread.Sleep(50)
        Next
        Assert.Contains(".NET Framework", texts("lblMessage"))
        Assert.Contains("4.5", texts("lblDotNet45"))
        Assert.Contains("4.0.3", texts("lblDotNet403"))

        form.Invoke(Sub() form.Close())
        Assert.True(mainThread.Join(10000), "the program did not end when its form closed")
    End Sub

End Class
