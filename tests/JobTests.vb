' One test a job of ../shared/jobs.md, through the program's own code. They run in one class, so
' one at a time: the window and the module share the module's state. Job 2 needs the stand-ins
' up (stubs/up.sh), and every job runs behind the licence check, which stays in force.
Public Class JobTests

    <Fact>
    Public Sub WindowOpensNotActivatedWithActivateEnabled()
        Using form As New Form1()
            form.Show()
            Assert.True(form.Controls("lbl_notActivated").Visible)
            Assert.False(form.Controls("lbl_isActivated").Visible)
            Assert.True(form.Controls("Btn_Activate").Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub TrialActivationIsRefusedAndKeepsItsLicenceId()
        Assert.Equal(-4, xlviking.xlviking_activate("trial"))
        Assert.NotNull(Registry.LocalMachine.OpenSubKey("Software\xl-viking").GetValue("tlic"))
    End Sub

    <Fact>
    Public Sub CancelClosesTheWindow()
        Dim form As New Form1()
        form.Show()
        CType(form.Controls("Btn_Cancel"), Button).PerformClick()
        Assert.True(form.IsDisposed)
    End Sub

    <Fact>
    Public Sub FormulaCallsGiveTheirLockedAnswersWhileNotActivated()
        Assert.Equal(-2, xlviking.xlviking_getCellRefs("=A1+B2", "'[Book1]Sheet1'!$C$3", "Sheet1")(0))
        Assert.Equal("0", xlviking.xlviking_sExponents("A1^2"))
        Assert.Equal("0", xlviking.xlviking_sXlnFormat("SUM(A1:B2)"))
        Assert.Equal("0", xlviking.xlviking_sScientific("12345678"))
    End Sub

    <Fact>
    Public Sub TransformPutsEachValueInPlaceOfItsReference()
        Assert.Equal("3*4+A", xlviking.xlviking_sTransform("A1 * B2 + A", {"A1", "B2"}, {3, 4}, {False, False}))
    End Sub

    <Fact>
    Public Sub XlvFormatGivesTheFreeEditionsAnswer()
        Assert.Equal("XL-Viking Pro Version", xlviking.xlviking_sXlvFormat("=A1+B2"))
    End Sub

End Class
