''' <summary>
''' Checks how frmDataupdate starts from Config.ini: the keys it reads, which databases it lists for
''' the server, and the one message it gives when the server can't be reached. Each test writes a
''' fresh working folder and Config.ini, then opens the form and reads its fields or its database
''' box.
''' </summary>
Public Class KhoiDongTests
    <Fact>
    Public Sub CuaSoMoVoiCauHinhTuConfigIni()
        TaoThuMucLamViec("KeToan2024")
        ' Key case is ignored, a line without '=' is skipped, a value keeps everything after its
        ' first '=', and a later Database line overrides an earlier one.
        GhiConfig("server=" & sServerThu, "UID=sa", "no equals sign here", "PWD=a=b", "Database=Cu", "DATABASE=KeToan2024")
        Using frm As New frmDataupdate
            frm.Show()
            Assert.Equal({sServerThu, "sa", "a=b", "KeToan2024"}, {sServer, sUID, sPwd, sDatabase})
            Assert.Equal("KeToan2024", frm.cboDatabase.Text)
        End Using
    End Sub

    <Fact>
    Public Sub VaoHopChonLietKeCoSoDuLieuKeToanVaBanHang()
        TaoThuMucLamViec("KeToan2024", "banhang2025", "Northwind")
        For Each sCauHinh As String In {"ketoan2024", "KeToan2024"}
            GhiConfig("Server=" & sServerThu, "UID=sa", "PWD=", "Database=" & sCauHinh)
            Using frm As New frmDataupdate
                frm.Show()
                frm.cboDatabase.Select()
                ' Northwind is not listed.
                Assert.Equal({"banhang2025", "KeToan2024"}, frm.cboDatabase.Items.Cast(Of String).ToArray())
                ' Only an exact name match is preselected.
                Assert.Equal(If(sCauHinh = "KeToan2024", sCauHinh, ""), frm.cboDatabase.Text)
            End Using
        Next
    End Sub

    <Fact>
    Public Sub ServerKhongCoBaoKiemTraCauHinh()
        ' The server folder NoSuchServer is never made, so connecting fails.
        TaoThuMucLamViec()
        GhiConfig("Server=NoSuchServer", "UID=sa", "PWD=", "Database=KeToan2024")
        Using frm As New frmDataupdate
            frm.Show()
            ' Entering the database box makes the connection, and its failure shows a single
            ' message.
            Dim lstThongBao As List(Of String) = TraLoiThongBao(Sub() frm.cboDatabase.Select())
            Assert.Equal({"Kiểm tra cấu hình cơ sở dữ liệu"}, lstThongBao)
            Assert.Empty(frm.cboDatabase.Items)
        End Using
    End Sub
End Class
