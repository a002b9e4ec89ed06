' Handles key presses. Escape stops the game only when pressed again while the exit cooldown is
' still positive, and Pause toggles pausing. In regular display mode, and only while unpaused, the
' configured direction keys set movement flags.
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private Sub Form1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then
            ' A second Escape while ExitCooldown is above zero clears Running. Otherwise this
            ' press sets the cooldown to 60.
            If ExitCooldown > 0 Then
                Running = False
            Else
                ExitCooldown = 60
            End If
        ElseIf e.KeyCode = Keys.Pause Then
            Paused = Not Paused
        End If

        If Dispmode = DispModes.Regular Then
            ' Direction keys pressed while paused are ignored, so no movement flag is set.
            If Not Paused Then
                If e.KeyCode = LeftKey Then
                    GoLeft = True
                ElseIf e.KeyCode = UpKey Then
                    GoUp = True
                ElseIf e.KeyCode = RightKey Then
                    GoRight = True
                ElseIf e.KeyCode = DownKey Then
                    GoDown = True
                End If
            End If
        End If
    End Sub

End Class
