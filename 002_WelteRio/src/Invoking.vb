Friend Class Invoking

    Private Delegate Sub AddToTextBoxDelegate(ByVal Control As System.Windows.Forms.TextBox, ByVal msg As String, ByVal AppendText As Boolean)

    Public Sub TextBox(ByVal TextBoxControl As System.Windows.Forms.TextBox, ByVal Text As String, Optional ByVal AppendText As Boolean = False)
        'InvokeRequired required compares the thread ID of the
        'calling thread to the thread ID of the creating thread.
        'If these threads are different, it returns true.
        If TextBoxControl.InvokeRequired Then
            ' The queued call re-enters this method on the window's thread, where InvokeRequired
            ' is false.
            Dim d As New AddToTextBoxDelegate(AddressOf TextBox)
            If AppendText Then
                ' BeginInvoke does not wait, so the text appears later.
                TextBoxControl.BeginInvoke(d, New Object() {TextBoxControl, Text, True})
            Else
                TextBoxControl.BeginInvoke(d, New Object() {TextBoxControl, Text, False})
            End If
        Else
            ' Display failures are discarded and never reach the caller.
            Try
                If AppendText = True Then
                    TextBoxControl.AppendText(Text)
                Else
                    TextBoxControl.Text = Text
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

End Class
