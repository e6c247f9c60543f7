''' <summary>
''' Shows on load whether the program is activated, and lets the user request a trial activation
''' that reacts to each result code from the xlviking module. Load calls xlviking_init before any
''' status query. The click handler maps code 1, code -4, code -3 and any other value to messages. A
''' counter kept across clicks closes the form on the third -4 result.
''' </summary>
Public Class Form1
    ''' <summary>
    ''' Counts -4 results for the life of the form and is never reset, so the third such result
    ''' closes the form.
    ''' </summary>
    Dim activationAttempts As Integer = 0

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        xlviking.xlviking_init()


        ' Only a return of exactly 1 counts as activated, and then the button is disabled so
        ' activation cannot be requested again.
        If xlviking.xlviking_isActivated() = 1 Then
            lbl_isActivated.Text = lbl_isActivated.Text & "Expires: " & xlviking.xlviking_GetDisplayExpiry()
            lbl_isActivated.Visible = True
            Btn_Activate.Enabled = False
        Else
            lbl_notActivated.Visible = True
        End If

        Console.WriteLine(xlviking.xlviking_Encrypt("2014-01-01"))
    End Sub

    Private Sub Btn_Activate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Btn_Activate.Click
        Dim activation As Integer
        Me.Cursor = Cursors.WaitCursor

        activation = xlviking.xlviking_activate("trial")

        Me.Cursor = Cursors.Default

        Select Case activation
            Case 1
                MsgBox("XL-Viking has been successfully activated.")
                Me.Close()
            Case -4
                activationAttempts += 1
                If activationAttempts = 3 Then
                    MsgBox("XL-Viking could not be activated.  Please try again.")
                    Me.Close()
                Else
                    MsgBox("XL-Viking could not be activated.  Please try again.")
                End If
            Case -3
                MsgBox("There was an error while communicating with the activation server.  Please try again later.")
            Case Else
                MsgBox("XL-Viking could not be activated due to a processing error.  Please try again.  (Error Code " & activation & ")")
        End Select

    End Sub

    Private Sub Btn_Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Btn_Cancel.Click
        Me.Close()
    End Sub

    Private Sub Label1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Label1.Click

    End Sub
End Class
