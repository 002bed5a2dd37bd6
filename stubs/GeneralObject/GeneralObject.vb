' Stand-in for the maker's GeneralObject control library, which can't be had here. It holds only
' what Dataupdate uses: the TVButton control, the TuDien dictionary and the TVProgressForm dialog.

Public Class TVButton
    Inherits Button
End Class

' Dataupdate only creates the dictionary and calls none of its members.
Public Class TuDien
    Public Sub New(ByVal sDuongDan As String, ByVal sNgonNgu As String)
    End Sub
End Class

Public Module mdlGeneral
    ''' <summary>
    ''' Says that the update is under way. It is shown with ShowDialog on a thread of its own and
    ''' closed from another thread, so Close only asks for it to close and the dialog's own timer
    ''' closes it. A Close that comes before the dialog shows closes it as soon as it shows. The
    ''' timer sets DialogResult rather than calling Close, because Mono ignores Close on a form that
    ''' another dialog has disabled, and only a set DialogResult gives back the windows that
    ''' ShowDialog disabled.
    ''' </summary>
    Public Class TVProgressForm
        Inherits Form
        Private WithEvents tmrDong As New Timer With {.Interval = 100}
        Private blnDong As Boolean

        Public Sub New()
            Dim lblThongBao As New Label With {.Text = "Đang cập nhật cấu trúc dữ liệu...", .Location = New Point(12, 12), .Size = New Size(296, 20)}
            Dim prgTienTrinh As New ProgressBar With {.Style = ProgressBarStyle.Marquee, .Location = New Point(12, 40), .Size = New Size(296, 20)}
            Controls.Add(lblThongBao)
            Controls.Add(prgTienTrinh)
            ClientSize = New Size(320, 72)
            ControlBox = False
            FormBorderStyle = FormBorderStyle.FixedDialog
            StartPosition = FormStartPosition.CenterScreen
            Text = "Update cấu trúc cơ sở dữ liệu"
        End Sub

        Public Shadows Sub Close()
            blnDong = True
        End Sub

        Protected Overrides Sub OnShown(ByVal e As EventArgs)
            MyBase.OnShown(e)
            tmrDong.Start()
        End Sub

        Private Sub tmrDong_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmrDong.Tick
            If blnDong Then
                blnDong = False
                tmrDong.Stop()
                DialogResult = DialogResult.Cancel
            End If
        End Sub
    End Class
End Module
