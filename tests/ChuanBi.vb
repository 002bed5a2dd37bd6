Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Makes what a run of the program needs: a working folder that holds the stand-in server's
' databases and C:/temp, and Config.ini beside the running exe.
Friend Module ChuanBi
    Friend Const sServerThu As String = "SrvTest"

    Friend Function TaoThuMucLamViec(ByVal ParamArray arrDatabase() As String) As String
        Dim sThuMuc As String = Path.Combine(Application.StartupPath, "work", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(sThuMuc, sServerThu))
        Directory.CreateDirectory(Path.Combine(sThuMuc, "C:", "temp"))
        For Each sDatabase As String In arrDatabase
            File.WriteAllText(Path.Combine(sThuMuc, sServerThu, sDatabase & ".sql"), "-- " & sDatabase & Environment.NewLine)
        Next
        Environment.CurrentDirectory = sThuMuc
        Return sThuMuc
    End Function

    Friend Sub GhiConfig(ByVal ParamArray arrDong() As String)
        File.WriteAllLines(Path.Combine(Application.StartupPath, "Config.ini"), arrDong)
    End Sub

    ' Runs "Thực hiện" on a new stand-in database and returns the working folder: what the update
    ' sent is in <folder>/SrvTest/<database>.sql, and the scripts it wrote in <folder>/C:/temp.
    Friend Function CapNhat(ByVal sDatabase As String) As String
        Dim sThuMuc As String = TaoThuMucLamViec(sDatabase)
        GhiConfig("Server=" & sServerThu, "UID=sa", "PWD=", "Database=" & sDatabase)
        Using frm As New frmDataupdate
            frm.Show()
            Assert.Equal({"Hoàn tất!"}, TraLoiThongBao(Sub() frm.btnUpdate.PerformClick()))
        End Using
        Return sThuMuc
    End Function

    ' Runs the action, answers each message box that it shows and returns their texts. A run is
    ' over once the progress dialog, which closes on its own thread, is gone too.
    Friend Function TraLoiThongBao(ByVal action As Action) As List(Of String)
        Dim lstThongBao As New List(Of String)
        Dim tmrTraLoi As New Timer With {.Interval = 50}
        AddHandler tmrTraLoi.Tick,
            Sub()
                For Each frm As Form In Application.OpenForms.Cast(Of Form).ToArray()
                    If frm.GetType().Name = "MessageBoxForm" AndAlso frm.Visible Then
                        lstThongBao.Add(CStr(frm.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(frm)))
                        frm.Close()
                    End If
                Next
            End Sub
        tmrTraLoi.Start()
        Try
            action()
            Dim dHetHan As Date = Now.AddSeconds(5)
            Do While myProgress.Visible AndAlso Now < dHetHan
                Threading.Thread.Sleep(20)
            Loop
        Finally
            tmrTraLoi.Dispose()
        End Try
        Return lstThongBao
    End Function
End Module
