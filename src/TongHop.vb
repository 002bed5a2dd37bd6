''' <summary>
''' Installs a set of reporting views and stored procedures into a SQL Server database by writing
''' each T-SQL script to a file under sTempPath and handing it to ThucthiSQLFile with the database
''' name. Thutuc_TongHop runs the builders in a fixed order. The debit and credit detail views come
''' first, since every BC_TongHop procedure selects from their union. The procedures that rebuild or
''' refresh the BC_TongHop table follow, together with the two stock views, where the split view
''' reads from the plain one. All builders reuse the module-level sTempFile and sOutPutFile, each
''' overwriting them. Each builder catches its own exceptions and shows them in a message box, so
''' one failing step does not stop the steps after it.
''' </summary>
Module TongHop
#Region "Tong hop"
    ''' <summary>
    ''' Call order matters: both qry_TongHopChiTiet views exist before any procedure that unions
    ''' them is used, and qry_TonkhoTheoSoLuongChuan is created before
    ''' qry_TonkhoTheoSoLuongChuan_TachNoCo, whose view body selects from it.
    ''' </summary>
    Public Sub Thutuc_TongHop(ByVal objDatabase As SQLDMO.Database)
        qry_TongHopChiTietNo(objDatabase)
        qry_TongHopChiTietCo(objDatabase)
        sp_TongHopToanBo(objDatabase)
        sp_TongHopToanBoLapSoDuDauKy(objDatabase)
        sp_TongHopTheoChungTuMoiNhat(objDatabase)
        qry_TonkhoTheoSoLuongChuan(objDatabase)
        qry_TonkhoTheoSoLuongChuan_TachNoCo(objDatabase)
        sp_TongHopTheoLoaiChungTu(objDatabase)
        sp_TongHopTheoSoPhieu(objDatabase)
        sp_TongHopTheoThang(objDatabase)

    End Sub

    ''' <summary>
    ''' Builds the credit-side detail view: each PS_ChiTiet line with a credit account becomes one
    ''' row where TKID is the credit account, TKDoiUngID the debit account and NoCo is 1; its
    ''' debit-side twin yields NoCo -1, so a line carrying both accounts appears twice once the two
    ''' views are unioned.
    ''' </summary>
    Private Sub qry_TongHopChiTietCo(ByVal objDatabase As SQLDMO.Database)
        Try
            ' sTempFile and sOutPutFile are shared module state, so after Thutuc_TongHop finishes
            ' they point at the last builder's files.
            sTempFile = sTempPath + "qry_TongHopChiTietCo.sql"
            sOutPutFile = sTempPath + "qry_TongHopChiTietCo_report.txt"
            If System.IO.File.Exists(Khaibao.sTempFile) Then
                System.IO.File.Delete(sTempFile)
            End If
            Dim sw1 As System.IO.TextWriter = System.IO.File.CreateText(sTempFile)
            ' Doubling any closing bracket keeps the database name a single bracketed identifier,
            ' e.g. a name a]b is written as [a]]b].
            sw1.WriteLine("use [" & Replace(objDatabase.Name, "]", "]]") & "]")
            sw1.WriteLine("GO")
            sw1.WriteLine("if exists(select * from sysobjects where name='qry_TongHopChiTietCo')")
            sw1.WriteLine("drop view qry_TongHopChiTietCo")
            ' This batch separator ends the drop batch so CREATE VIEW starts its own batch, which
            ' T-SQL requires for a view definition.
            sw1.WriteLine("      go")
            sw1.WriteLine("CREATE View qry_TongHopChiTietCo")
            sw1.WriteLine("AS")
            ' The inner derived table A joins each PS_ChungTu header to its PS_ChiTiet lines on
            ' SoPhieu and Thang, keeps lines with a credit account, and drops lines whose NoiBo
            ' value appears in Sys_ThongTinKhachhang.ChiInDuLieuThue, while NoiBo 0 or null is
            ' always kept. The chain of RIGHT OUTER JOINs, closed by the trailing ON clauses,
            ' keeps every row of A even when a lookup finds nothing. TKGoc, TKCap2 and TKCap3 take
            ' the highest SoHieu at levels 1, 2 and 3 sharing the first 3, 6 or 9 characters of
            ' TKCoID. The column list and order must stay identical to qry_TongHopChiTietNo,
            ' because the procedures combine both with Select * and union all.
            sw1.WriteLine("SELECT  B.TenVatTu AS TenVatTu,B.DVT as DVTChuan,B.TheoDoiChiPhi as TheoDoiChiphi,D.TenKhoHang AS TenKhoHang, G.NguoiDaiDien AS NguoiDaiDien, G.Chucvu AS Chucvu, G.Fax AS Fax, G.DienThoai AS DienThoai, G.SoNgay AS SoNgay, G.LoaiDoiTuongCongNoID AS LoaiDoiTuongCongNoID, J.TenLoaiDoiTuongCongNo AS TenLoaiDoiTuongCongNo, I.TenKhuVuc AS TenKhuVuc, I.NhanVienKDID AS NhanVienKDID, F.TenNhanVienKD AS TenNhanVienKD, G.KhuVucID AS KhuVucID, A.*,(Select Max(Sohieu) from DM_TaiKhoan where Cap=1 and left(SoHieu,3)=left(A.TKCoID,3)) as TKGoc, (Select Max(Sohieu) from DM_TaiKhoan where Cap=2 and left(SoHieu,6)=left(A.TKCoID,6)) as TKCap2, (Select Max(Sohieu) from DM_TaiKhoan where Cap=3 and left(SoHieu,9)=left(A.TKCoID,9)) as TKCap3, H.TenYeuToQuanly AS TenYeuToQuanly,H.GhiChu as YeuToquanLy_GhiChu,H.NgayBatDau as YeuToQuanLy_NgayBatdau,H.NgayKetThuc as YeuToQuanLy_NgayKetthuc,H.DoiTuongCongNoID as YeuToQuanLy_DoiTuongCongNoID,H.TenDoiTuongCongNo as YeuToQuanLy_TenDoiTuongCongNo,B.LoaiVatTuID AS LoaiVatTuID,C.TenLoaiVatTu, H.LoaiYeuToQuanLyID AS LoaiYeuToQuanLyID,  K.TenPhongBan,L.TenKhoanMucChiPhi,M.TenMaThongKe,O.TenLoHang,P.TenCongDoan,Q.TenBoPhan,  R.TenCapMot,R.TenCapHai,R.TenCapBa,R.TenCapBon,R.TenCapNam,R.TenCapSau,  R.TenCapBay,R.TenCapTam,R.TenCapChin,R.TenCapMuoi FROM         DM_LoaiDoiTuongCongNo J RIGHT OUTER JOIN DM_NhanVienKD F RIGHT OUTER JOIN DM_KhuVuc I ON F.ID = I.NhanVienKDID RIGHT OUTER JOIN DM_LoaiYeuToQuanLy E RIGHT OUTER JOIN DM_LoaiVatTu C RIGHT OUTER JOIN DM_YeuToQuanLy H RIGHT OUTER JOIN (SELECT  A.MaCty,A.TenCty,A.VAT_Seri,A.VAT_So,A.NgayNhap, A.SoCT, A.NgayCT,A.LoaiTien,A.TyGia,A.TyGiaNhoHon,A.ThoiHanThanhToan,A.NganHangID,A.TenNganHang,A.DiaChiNganHang,A.TaiKhoan,A.NganHangNguoiNhanID,A.TenNganHangNguoiNhan,A.DiaChiNganHangNguoiNhan,A.TaiKhoanNguoiNhan,B.DoiTuongCongNoID_ChiTiet as DoiTuongCongNoID, E.TenDoiTuongCongNo,E.DiaChi,E.MaSothue, A.NguoiGiaoDich,A.NoiDung, A.UserID, A.ChungTuID, A.HinhThucThanhToan, A.CTGoc,A.ViTri,A.ViTri_SoCT,A.Sapxep,A.ThueSuat_ChungTu,A.BoPhanID,A.TinhTrang,B.*, B.TKCoID AS TKID, D.TenTaiKhoan AS TenTK,D.TenEng as TenTKEng,D.Kieu,D.Cap as CapTK, B.TKNoID AS TKDoiUngID, C.TenTaiKhoan AS TenTKDoiUng,C.TenEng as TenTKDoiUngEng,  1 AS NoCo FROM         DM_TaiKhoan C RIGHT OUTER JOIN PS_ChungTu A INNER JOIN PS_ChiTiet B LEFT OUTER JOIN DM_TaiKhoan D ON B.TKCoID = D.SoHieu LEFT OUTER JOIN  DM_DoiTuongCongNo E on B.DoiTuongCongNoID_Chitiet=E.ID ON  A.SoPhieu = B.SoPhieu AND A.Thang = B.Thang ON C.SoHieu = B.TKNoID where (not TkCoID is null) and (NoiBo=0 or NoiBo is null or not NoiBo in (Select ChiInDuLieuThue from Sys_ThongTinKhachhang)) ) A LEFT OUTER JOIN DM_DoiTuongCongNo G ON A.DoiTuongCongNoID = G.ID LEFT OUTER JOIN DM_VatTu B ON A.VatTuID = B.ID LEFT OUTER JOIN DM_Khohang D ON A.KhoHangID = D.ID LEFT OUTER JOIN DM_PhongBan K ON A.PhongBanID = K.ID LEFT OUTER JOIN DM_KhoanMucChiPhi L ON A.KhoanMucChiPhi = L.ID LEFT OUTER JOIN DM_LoHang O  ON A.LoHangID=O.ID LEFT OUTER JOIN DM_MaThongKe M ON A.MaThongKeID = M.ID  LEFT OUTER JOIN GT_DM_CongDoan P ON A.CongDoanID = P.ID  LEFT OUTER JOIN DM_BoPhan Q ON A.BoPhanID = Q.ID  LEFT OUTER JOIN DM_DoanhSoTheoCap R ON A.DoanhSoTheoCapID = R.ID  ON H.ID = A.YeuToQuanLyID ON C.ID = B.LoaiVatTuID ON E.ID = H.LoaiYeuToQuanLyID ON I.ID = G.KhuVucID ON J.ID = G.LoaiDoiTuongCongNoID")
            sw1.WriteLine("GO")
            sw1.Flush()
            sw1.Close()

            ' sOutPutFile is set above but only the script path and database name are passed here.
            ThucthiSQLFile(sTempFile, objDatabase.Name)

        Catch ex As Exception
            ' The exception is shown and swallowed, so Thutuc_TongHop goes on to the next builder.
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Mirror of qry_TongHopChiTietCo for the debit side: TKID comes from TKNoID, the counterpart
    ''' account from TKCoID, lines need a debit account, and the account-level lookups use TKNoID;
    ''' any column change must be made in both views in the same position.
    ''' </summary>
    Private Sub qry_TongHopChiTietNo(ByVal objDatabase As SQLDMO.Database)
        Try
            sTempFile = sTempPath + "qry_TongHopChiTietNo.sql"
            sOutPutFile = sTempPath + "qry_TongHopChiTietNo_report.txt"
            If System.IO.File.Exists(Khaibao.sTempFile) Then
                System.IO.File.Delete(sTempFile)
            End If
            Dim sw1 As System.IO.TextWriter = System.IO.File.CreateText(sTempFile)
            sw1.WriteLine("use [" & Replace(objDatabase.Name, "]", "]]") & "]")
            sw1.WriteLine("GO")
            sw1.WriteLine("if exists(select * from sysobjects where name='qry_TongHopChiTietNo')")
            sw1.WriteLine("drop view qry_TongHopChiTietNo")
            sw1.WriteLine("      go")
            sw1.WriteLine("CREATE View qry_TongHopChiTietNo")
            sw1.WriteLine("AS")
            ' The expression "- 1 AS NoCo" gives the value -1, which marks debit rows against the
            ' credit view's 1.
            sw1.WriteLine("SELECT  B.TenVatTu AS TenVatTu,B.DVT as DVTChuan,B.TheoDoiChiPhi as TheoDoiChiphi,D.TenKhoHang AS TenKhoHang, G.NguoiDaiDien AS NguoiDaiDien, G.Chucvu AS Chucvu, G.Fax AS Fax, G.DienThoai AS DienThoai, G.SoNgay AS SoNgay, G.LoaiDoiTuongCongNoID AS LoaiDoiTuongCongNoID, J.TenLoaiDoiTuongCongNo AS TenLoaiDoiTuongCongNo, I.TenKhuVuc AS TenKhuVuc, I.NhanVienKDID AS NhanVienKDID, F.TenNhanVienKD AS TenNhanVienKD, G.KhuVucID AS KhuVucID, A.*,(Select Max(Sohieu) from DM_TaiKhoan where Cap=1 and left(SoHieu,3)=left(A.TKNoID,3)) as TKGoc, (Select Max(Sohieu) from DM_TaiKhoan where Cap=2 and left(SoHieu,6)=left(A.TKNoID,6)) as TKCap2, (Select Max(Sohieu) from DM_TaiKhoan where Cap=3 and left(SoHieu,9)=left(A.TKNoID,9)) as TKCap3, H.TenYeuToQuanly AS TenYeuToQuanly,H.GhiChu as YeuToquanLy_GhiChu,H.NgayBatDau as YeuToQuanLy_NgayBatdau,H.NgayKetThuc as YeuToQuanLy_NgayKetthuc,H.DoiTuongCongNoID as YeuToQuanLy_DoiTuongCongNoID,H.TenDoiTuongCongNo as YeuToQuanLy_TenDoiTuongCongNo,B.LoaiVatTuID AS LoaiVatTuID,C.TenLoaiVatTu, H.LoaiYeuToQuanLyID AS LoaiYeuToQuanLyID,  K.TenPhongBan,L.TenKhoanMucChiPhi,M.TenMaThongKe,O.TenLoHang,P.TenCongDoan,Q.TenBoPhan,  R.TenCapMot,R.TenCapHai,R.TenCapBa,R.TenCapBon,R.TenCapNam,R.TenCapSau,  R.TenCapBay,R.TenCapTam,R.TenCapChin,R.TenCapMuoi FROM         DM_LoaiDoiTuongCongNo J RIGHT OUTER JOIN DM_NhanVienKD F RIGHT OUTER JOIN DM_KhuVuc I ON F.ID = I.NhanVienKDID RIGHT OUTER JOIN DM_LoaiYeuToQuanLy E RIGHT OUTER JOIN DM_LoaiVatTu C RIGHT OUTER JOIN DM_YeuToQuanLy H RIGHT OUTER JOIN (SELECT     A.MaCty,A.TenCty,A.VAT_Seri,A.VAT_So,A.NgayNhap, A.SoCT, A.NgayCT,A.LoaiTien,A.TyGia,A.TyGiaNhoHon,A.ThoiHanThanhToan,A.NganHangID,A.TenNganHang,A.DiaChiNganHang,A.TaiKhoan,A.NganHangNguoiNhanID,A.TenNganHangNguoiNhan,A.DiaChiNganHangNguoiNhan,A.TaiKhoanNguoiNhan,B.DoiTuongCongNoID_ChiTiet as DoiTuongCongNoID, E.TenDoiTuongCongNo,E.DiaChi,E.MaSothue, A.NguoiGiaoDich,A.NoiDung, A.UserID, A.ChungTuID, A.HinhThucThanhToan, A.CTGoc,A.ViTri,A.ViTri_SoCT,A.Sapxep,A.ThueSuat_ChungTu,A.BoPhanID,A.TinhTrang,B.*, B.TKNoID AS TKID, D.TenTaiKhoan AS TenTK,D.TenEng as TenTKEng,D.Kieu,D.Cap as CapTK,  B.TKCoID AS TKDoiUngID, C.TenTaiKhoan AS TenTKDoiUng,C.TenEng as TenTKDoiUngEng, - 1 AS NoCo FROM         DM_TaiKhoan C RIGHT OUTER JOIN PS_ChungTu A INNER JOIN PS_ChiTiet B LEFT OUTER JOIN DM_TaiKhoan D ON B.TKNoID = D.SoHieu LEFT OUTER JOIN  DM_DoiTuongCongNo E on B.DoiTuongCongNoID_Chitiet=E.ID ON  A.SoPhieu = B.SoPhieu AND A.Thang = B.Thang ON C.SoHieu = B.TKCoID where (not TkNoID is null) and (NoiBo=0 or NoiBo is null or not NoiBo in (Select ChiInDuLieuThue from Sys_ThongTinKhachhang)) ) A LEFT OUTER JOIN DM_DoiTuongCongNo G ON A.DoiTuongCongNoID = G.ID LEFT OUTER JOIN DM_VatTu B ON A.VatTuID = B.ID LEFT OUTER JOIN DM_Khohang D ON A.KhoHangID = D.ID LEFT OUTER JOIN DM_PhongBan K ON A.PhongBanID = K.ID LEFT OUTER JOIN DM_KhoanMucChiPhi L ON A.KhoanMucChiPhi = L.ID LEFT OUTER JOIN DM_LoHang O  ON A.LoHangID=O.ID LEFT OUTER JOIN DM_MaThongKe M ON A.MaThongKeID = M.ID  LEFT OUTER JOIN GT_DM_CongDoan P ON A.CongDoanID = P.ID  LEFT OUTER JOIN DM_BoPhan Q ON A.BoPhanID = Q.ID  LEFT OUTER JOIN DM_DoanhSoTheoCap R ON A.DoanhSoTheoCapID = R.ID  ON H.ID = A.YeuToQuanLyID ON C.ID = B.LoaiVatTuID ON E.ID = H.LoaiYeuToQuanLyID ON I.ID = G.KhuVucID ON J.ID = G.LoaiDoiTuongCongNoID")
            sw1.WriteLine("GO")
            sw1.Flush()
            sw1.Close()
            ThucthiSQLFile(sTempFile, objDatabase.Name)


        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Installs the full rebuild: BC_TongHop is dropped and recreated from the union of both detail
    ''' views, and every PS_ChiTiet line is then marked as reported.
    ''' </summary>
    Private Sub sp_TongHopToanBo(ByVal objDatabase As SQLDMO.Database)
        Try
            sTempFile = sTempPath + "sp_TongHopToanBo.sql"
            sOutPutFile = sTempPath + "sp_TongHopToanBo_report.txt"
            If System.IO.File.Exists(Khaibao.sTempFile) Then
                System.IO.File.Delete(sTempFile)
            End If
            Dim sw1 As System.IO.TextWriter = System.IO.File.CreateText(sTempFile)
            sw1.WriteLine("use [" & Replace(objDatabase.Name, "]", "]]") & "]")
            sw1.WriteLine("if exists(select * from sysobjects where name='sp_TongHopToanBo')")
            sw1.WriteLine("drop proc sp_TongHopToanBo")
            sw1.WriteLine("go")
            ' Dropping BC_TongHop at install time means sp_TongHopTheoThang,
            ' sp_TongHopTheoLoaiChungTu and sp_TongHopTheoSoPhieu do nothing until a full rebuild
            ' runs, since each of them is guarded by an existence check on the table.
            sw1.WriteLine("if exists(Select * from sysobjects where name='BC_TongHop')")
            sw1.WriteLine("Drop Table BC_TongHop")
            sw1.WriteLine("go")
            sw1.WriteLine("CREATE PROCEDURE sp_TongHopToanBo")
            sw1.WriteLine("AS")
            ' Recreating the table with SELECT INTO on every run makes BC_TongHop's columns follow
            ' the current view definitions, which the later Insert ... Select * procedures depend
            ' on.
            sw1.WriteLine("if exists(Select * from sysobjects where name='BC_TongHop')")
            sw1.WriteLine("Drop Table BC_TongHop")
            ' The TongHop flag is set to 1 before the transaction and reset to 0 after it, outside
            ' the begin/commit pair.
            sw1.WriteLine("Update Sys_TinhTrang set TongHop=1")
            sw1.WriteLine("begin tran")
            ' The trigger is disabled only around the MaCty/TenCty back-fill and re-enabled before
            ' the commit, so those updates do not fire trg_CapNhatChungTu.
            sw1.WriteLine("alter table PS_ChungTu disable trigger trg_CapNhatChungTu")
            ' Top 1 without an ORDER BY takes whichever row the server returns first; with an
            ' empty Sys_ThongTinKhachHang the subquery yields null.
            sw1.WriteLine("Update PS_ChungTu set MaCty=(Select Top 1 MaCty from Sys_ThongTinKhachHang)  where MaCty is null or MaCty=''")
            sw1.WriteLine("Update PS_ChungTu set TenCty=(Select Top 1 TenCty from Sys_ThongTinKhachHang)  where TenCty is null or TenCty=''")
            ' Union all keeps both sides of each line: a line with debit and credit accounts
            ' contributes one row with NoCo -1 and one with NoCo 1.
            sw1.WriteLine("select * into BC_TongHop from (Select * from qry_TonghopChiTietNo union all Select * from qry_TonghopChiTietCo) A")
            sw1.WriteLine("update BC_Tonghop set NoiBo=0 where NoiBo is null")
            sw1.WriteLine("update BC_Tonghop set TinhTrang=0 where TinhTrang is null")
            ' Marking every line here is what lets sp_TongHopTheoChungTuMoiNhat later add only
            ' lines entered after this rebuild.
            sw1.WriteLine("update PS_ChiTiet set DaLapbaocao=1 where dalapbaocao=0 or dalapbaocao is null")
            sw1.WriteLine("alter table PS_ChungTu enable trigger trg_CapNhatChungTu")
            ' @@Error holds the status of the statement just before it, the trigger re-enable; a
            ' nonzero value rolls back everything since begin tran.
            sw1.WriteLine("if @@Error<>0 rollback tran else commit tran")
            sw1.WriteLine("Update Sys_TinhTrang set TongHop=0")
            sw1.WriteLine("GO")
            sw1.Flush()
            sw1.Close()

            ThucthiSQLFile(sTempFile, objDatabase.Name)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    Private Sub sp_TongHopToanBoLapSoDuDauKy(ByVal objDatabase As SQLDMO.Database)
        Try
            sTempFile = sTempPath + "sp_TongHopToanBoLapSoDuDauKy.sql"
            sOutPutFile = sTempPath + "sp_TongHopToanBoLapSoDuDauKy_report.txt"
            If System.IO.File.Exists(Khaibao.sTempFile) Then
                System.IO.File.Delete(sTempFile)
            End If
            Dim sw1 As System.IO.TextWriter = System.IO.File.CreateText(sTempFile)
            sw1.WriteLine("use [" & Replace(objDatabase.Name, "]", "]]") & "]")
            sw1.WriteLine("if exists(select * from sysobjects where name='sp_TongHopToanBoLapSoDuDauKy')")
            sw1.WriteLine("drop proc sp_TongHopToanBoLapSoDuDauKy")
            sw1.WriteLine("go")
            sw1.WriteLine("if exists(Select * from sysobjects where name='BC_TongHop')")
            sw1.WriteLine("Drop Table BC_TongHop")
            sw1.WriteLine("go")
            sw1.WriteLine("CREATE PROCEDURE sp_TongHopToanBoLapSoDuDauKy @NgayDauKy smalldatetime")
            sw1.WriteLine("AS")
            sw1.WriteLine("if exists(Select * from sysobjects where name='BC_TongHop')")
            sw1.WriteLine("Drop Table BC_TongHop")
            sw1.WriteLine("Update Sys_TinhTrang set TongHop=1")
            sw1.WriteLine("begin tran")
            sw1.WriteLine("alter table PS_ChungTu disable trigger trg_CapNhatChungTu")
            sw1.WriteLine("Update PS_ChungTu set MaCty=(Select Top 1 MaCty from Sys_ThongTinKhachHang)  where MaCty is null or MaCty=''")
            sw1.WriteLine("Update PS_ChungTu set TenCty=(Select Top 1 TenCty from Sys_ThongTinKhachHang)  where TenCty is null or TenCty=''")
            ' DateDiff(d, NgayNhap, @NgayDauKy) <= 0 keeps rows on or after the start date: a row
            ' entered on @NgayDauKy gives 0 and is kept as is, one entered a day earlier gives 1
            ' and goes into the summary below.
            sw1.WriteLine("select * into BC_TongHop from (Select * from qry_TonghopChiTietNo union all Select * from qry_TonghopChiTietCo) A where Datediff(d,NgayNhap,@NgayDauKy)<=0")
            sw1.WriteLine("declare @NgayTruoc smalldatetime")
            ' The opening rows are dated the day before @NgayDauKy, so they sort ahead of every
            ' kept row.
            sw1.WriteLine("set @NgayTruoc=dateadd(day,-1,@NgayDauKy)")
            ' One summary row is written per distinct combination of company, account, management
            ' factor, item and partner columns, with SoLuong, SoLuong2 and PhatSinh summed.
            ' SoPhieu and SoCT are set to 'DK', Thang to the month of @NgayTruoc, SapXep and STT
            ' to 0, and DaLapBaoCao to 1. Columns not listed stay null. Rows with a null NgayNhap
            ' meet neither date condition and appear in neither part.
            sw1.WriteLine("Insert into BC_TongHop(SoPhieu,Thang,SoCT,NgayNhap,NgayCT,SapXep,STT,DaLapBaoCao,MaCty,TenCty,YeuToQuanLyID,TenYeuToQuanLy,TKNoID,TKCoID,TKID,Kieu,TenTK,TenTkEng,TKGoc,TKCap2,TKCap3,NoCo,NoiBo,TinhTrang,VatTuID,TenVatTu,DVT,DoiTuongCongNoID,TenDoiTuongCongno,DoiTuongCongNoID_ChiTiet,TenDoiTuongCongNo_Chitiet,DiaChi,MasoThue,SoLuong,SoLuong2,PhatSinh) " & _
                         " Select 'DK',Month(@NgayTruoc),'DK',@NgayTruoc,@NgayTruoc,0,0,1,MaCty,TenCty,YeuToQuanLyID,TenYeuToQuanLy,TKNoID,TKCoID,TKID,Kieu,TenTK,TenTkEng,TKGoc,TKCap2,TKCap3,NoCo,NoiBo,TinhTrang,VatTuID,TenVatTu,DVT,DoiTuongCongNoID,TenDoiTuongCongno,DoiTuongCongNoID_ChiTiet,TenDoiTuongCongNo_Chitiet,DiaChi,MasoThue,sum(SoLuong),sum(SoLuong2),sum(PhatSinh) from  (Select * from qry_TonghopChiTietNo union all Select * from qry_TonghopChiTietCo) A where Datediff(d,NgayNhap,@NgayDauKy)>0 " & _
                         "group by MaCty,TenCty,YeuToQuanLyID,TenYeuToQuanLy,TKNoID,TKCoID,TKID,Kieu,TenTK,TenTkEng,TKGoc,TKCap2,TKCap3,NoCo,NoiBo,TinhTrang,VatTuID,TenVatTu,DVT,DoiTuongCongNoID,TenDoiTuongCongno,DoiTuongCongNoID_ChiTiet,TenDoiTuongCongNo_Chitiet,DiaChi,MasoThue")
            ' The null clean-up runs after the insert so it covers both the copied rows and the
            ' 'DK' summary rows.
            sw1.WriteLine("update BC_Tonghop set NoiBo=0 where NoiBo is null")
            sw1.WriteLine("update BC_Tonghop set TinhTrang=0 where TinhTrang is null")
            sw1.WriteLine("update PS_ChiTiet set DaLapbaocao=1 where dalapbaocao=0 or dalapbaocao is null")
            sw1.WriteLine("alter table PS_ChungTu enable trigger trg_CapNhatChungTu")
            sw1.WriteLine("if @@Error<>0 rollback tran else commit tran")
            sw1.WriteLine("Update Sys_TinhTrang set TongHop=0")
            sw1.WriteLine("GO")
            sw1.Flush()
            sw1.Close()

            ThucthiSQLFile(sTempFile, objDatabase.Name)

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Refreshes one month in place: that month's rows are deleted and re-inserted from the views
    ''' inside one transaction.
    ''' </summary>
    Private Sub sp_TongHopTheoThang(ByVal objDatabase As SQLDMO.Database)
        Try
            sTempFile = sTempPath + "sp_TongHopTheoThang.sql"
            sOutPutFile = sTempPath + "sp_TongHopTheoThang_report.txt"
            If System.IO.File.Exists(Khaibao.sTempFile) Then
                System.IO.File.Delete(sTempFile)
            End If
            Dim sw1 As System.IO.TextWriter = System.IO.File.CreateText(sTempFile)
            sw1.WriteLine("use [" & Replace(objDatabase.Name, "]", "]]") & "]")
            sw1.WriteLine("if exists(select * from sysobjects where name='sp_TongHopTheoThang')")
            sw1.WriteLine("drop proc sp_TongHopTheoThang")
            sw1.WriteLine("go")
            sw1.WriteLine("CREATE PROCEDURE sp_TongHopTheoThang @Thang int")
            sw1.WriteLine("AS")
            sw1.WriteLine("begin tran")
            ' When BC_TongHop does not exist the whole body is skipped and the empty transaction
            ' commits.
            sw1.WriteLine("if exists(Select * from sysobjects where name='BC_TongHop')")
            sw1.WriteLine("begin")
            sw1.WriteLine("Delete from BC_TongHop where Thang=@Thang")
            ' Insert ... Select * depends on BC_TongHop having the same column order as the views,
            ' which holds while the table was built by one of the SELECT INTO rebuilds.
            sw1.WriteLine("Insert into BC_TongHop Select * from (Select * from qry_TonghopChiTietNo union all Select * from qry_TonghopChiTietCo) A where Thang=@Thang")
            ' These two clean-ups scan the whole table, not only the refreshed month.
            sw1.WriteLine("update BC_Tonghop set NoiBo=0 where NoiBo is null")
            sw1.WriteLine("update BC_Tonghop set TinhTrang=0 where TinhTrang is null")
            ' Only this month's lines are flagged, so lines of other months keep their current
            ' flag.
            sw1.WriteLine("update PS_Chitiet set Dalapbaocao=1 where Thang=@Thang and (Dalapbaocao=0 or dalapbaocao is null)")
            sw1.WriteLine("end")
            sw1.WriteLine("if @@Error<>0 rollback tran else commit tran")
            sw1.WriteLine("GO")
            sw1.Flush()
            sw1.Close()
            ThucthiSQLFile(sTempFile, objDatabase.Name)


        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Refreshes the rows of one document type within one month, using the same delete-then-insert
    ''' pattern as sp_TongHopTheoThang.
    ''' </summary>
    Private Sub sp_TongHopTheoLoaiChungTu(ByVal objDatabase As SQLDMO.Database)
        Try
            sTempFile = sTempPath + "sp_TongHopTheoLoaiChungTu.sql"
            sOutPutFile = sTempPath + "sp_TongHopTheoLoaiChungTu_report.txt"
            If System.IO.File.Exists(Khaibao.sTempFile) Then
                System.IO.File.Delete(sTempFile)
            End If
            Dim sw1 As System.IO.TextWriter = System.IO.File.CreateText(sTempFile)
            sw1.WriteLine("use [" & Replace(objDatabase.Name, "]", "]]") & "]")
            sw1.WriteLine("if exists(select * from sysobjects where name='sp_TongHopTheoLoaiChungTu')")
            sw1.WriteLine("drop proc sp_TongHopTheoLoaiChungTu")
            sw1.WriteLine("go")
            sw1.WriteLine("CREATE PROCEDURE sp_TongHopTheoLoaiChungTu @Thang int,@ChungTuID varchar(20)")
            sw1.WriteLine("AS")
            sw1.WriteLine("begin tran")
            sw1.WriteLine("if exists(Select * from sysobjects where name='BC_TongHop')")
            sw1.WriteLine("begin")
            sw1.WriteLine("Delete from BC_TongHop where ChungTuID=@ChungTuID and Thang=@Thang")
            sw1.WriteLine("Insert into BC_TongHop Select * from (Select * from qry_TonghopChiTietNo union all Select * from qry_TonghopChiTietCo) A where ChungTuID=@ChungTuID and Thang=@Thang")
            sw1.WriteLine("update BC_Tonghop set NoiBo=0 where NoiBo is null")
            sw1.WriteLine("update BC_Tonghop set TinhTrang=0 where TinhTrang is null")
            ' PS_ChiTiet lines are matched to the document type through their header: a line is
            ' flagged when its month is @Thang and its SoPhieu belongs to a header of that month
            ' with ChungTuID = @ChungTuID.
            sw1.WriteLine("update PS_Chitiet set Dalapbaocao=1 where Thang=@Thang and (Dalapbaocao=0 or dalapbaocao is null) and SoPhieu in (Select SoPhieu from PS_ChungTu where Thang=@Thang and ChungTuID=@ChungTuID)")
            sw1.WriteLine("end")
            sw1.WriteLine("if @@Error<>0 rollback tran else commit tran")
            sw1.WriteLine("GO")
            sw1.Flush()
            sw1.Close()
            ThucthiSQLFile(sTempFile, objDatabase.Name)

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Appends only lines never reported; rows already in BC_TongHop are neither deleted nor
    ''' refreshed, so changes to reported lines need one of the other refresh procedures.
    ''' </summary>
    Private Sub sp_TongHopTheoChungTuMoiNhat(ByVal objDatabase As SQLDMO.Database)
        Try
            sTempFile = sTempPath + "sp_TongHopTheoChungTuMoiNhat.sql"
            sOutPutFile = sTempPath + "sp_TongHopTheoChungTuMoiNhat_report.txt"
            If System.IO.File.Exists(Khaibao.sTempFile) Then
                System.IO.File.Delete(sTempFile)
            End If
            Dim sw1 As System.IO.TextWriter = System.IO.File.CreateText(sTempFile)
            sw1.WriteLine("use [" & Replace(objDatabase.Name, "]", "]]") & "]")
            sw1.WriteLine("if exists(select * from sysobjects where name='sp_TongHopTheoChungTuMoiNhat')")
            sw1.WriteLine("drop proc sp_TongHopTheoChungTuMoiNhat")
            sw1.WriteLine("go")
            sw1.WriteLine("CREATE PROCEDURE sp_TongHopTheoChungTuMoiNhat")
            sw1.WriteLine("AS")
            ' With no BC_TongHop, a full rebuild runs first; that rebuild already flags every
            ' line, so the insert below then adds only lines entered in between.
            sw1.WriteLine("if not exists(Select * from sysobjects where name='BC_TongHop')")
            sw1.WriteLine("Exec sp_TongHopToanBo")
            sw1.WriteLine("begin tran")
            ' DaLapBaoCao reaches the views through B.*, which carries every PS_ChiTiet column.
            sw1.WriteLine("Insert into BC_TongHop Select * from (Select * from qry_TonghopChiTietNo union all Select * from qry_TonghopChiTietCo) A where (Dalapbaocao=0 or dalapbaocao is null)")
            sw1.WriteLine("update BC_Tonghop set NoiBo=0 where NoiBo is null")
            sw1.WriteLine("update BC_Tonghop set TinhTrang=0 where TinhTrang is null")
            ' The flag is set after the insert within the same transaction, so a line is marked
            ' only together with its copy into BC_TongHop.
            sw1.WriteLine("update PS_Chitiet set Dalapbaocao=1 where (Dalapbaocao=0 or dalapbaocao is null)")
            sw1.WriteLine("if @@Error<>0 rollback tran else commit tran")
            sw1.WriteLine("GO")
            sw1.Flush()
            sw1.Close()
            ThucthiSQLFile(sTempFile, objDatabase.Name)

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Refreshes a single voucher of one month; unlike the other refresh procedures, its null
    ''' clean-up is limited to that voucher's rows.
    ''' </summary>
    Private Sub sp_TongHopTheoSoPhieu(ByVal objDatabase As SQLDMO.Database)
        Try
            sTempFile = sTempPath + "sp_TongHopTheoSoPhieu.sql"
            sOutPutFile = sTempPath + "sp_TongHopTheoSoPhieu_report.txt"
            If System.IO.File.Exists(Khaibao.sTempFile) Then
                System.IO.File.Delete(sTempFile)
            End If
            Dim sw1 As System.IO.TextWriter = System.IO.File.CreateText(sTempFile)
            sw1.WriteLine("use [" & Replace(objDatabase.Name, "]", "]]") & "]")
            sw1.WriteLine("if exists(select * from sysobjects where name='sp_TongHopTheoSoPhieu')")
            sw1.WriteLine("drop proc sp_TongHopTheoSoPhieu")
            sw1.WriteLine("go")
            sw1.WriteLine("CREATE PROCEDURE sp_TongHopTheoSoPhieu @Thang int,@SoPhieu varchar(20)")
            sw1.WriteLine("AS")
            sw1.WriteLine("begin tran")
            sw1.WriteLine("if exists(Select * from sysobjects where name='BC_TongHop')")
            sw1.WriteLine("begin")
            sw1.WriteLine("Delete from BC_TongHop where SoPhieu=@SoPhieu and Thang=@Thang")
            sw1.WriteLine("Insert into BC_TongHop Select * from (Select * from qry_TonghopChiTietNo union all Select * from qry_TonghopChiTietCo) A where SoPhieu=@SoPhieu and Thang=@Thang")
            sw1.WriteLine("update BC_Tonghop set NoiBo=0 where NoiBo is null and SoPhieu=@SoPhieu and Thang=@Thang")
            sw1.WriteLine("update BC_Tonghop set TinhTrang=0 where TinhTrang is null and SoPhieu=@SoPhieu and Thang=@Thang")
            ' Every line of the voucher is flagged regardless of its current DaLapBaoCao value.
            sw1.WriteLine("update PS_Chitiet set Dalapbaocao=1 where SoPhieu=@SoPhieu and Thang=@Thang")
            sw1.WriteLine("end")
            sw1.WriteLine("if @@Error<>0 rollback tran else commit tran")
            sw1.WriteLine("GO")
            sw1.Flush()
            sw1.Close()
            ThucthiSQLFile(sTempFile, objDatabase.Name)

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Builds a stock view that converts each line's quantity and unit price into the item's base
    ''' unit. The inner derived table B lists the base unit of every DM_VatTu item with TyLe 1 and
    ''' TyLeLonHon 1, together with each alternate unit from DM_VatTu_DVT.
    ''' </summary>
    Private Sub qry_TonkhoTheoSoLuongChuan(ByVal objDatabase As SQLDMO.Database)
        Try
            sTempFile = sTempPath + "qry_TonKhoTheoSoLuongChuan.sql"
            sOutPutFile = sTempPath + "qry_TonKhoTheoSoLuongChuan_report.txt"
            If System.IO.File.Exists(Khaibao.sTempFile) Then
                System.IO.File.Delete(sTempFile)
            End If
            Dim sw1 As System.IO.TextWriter = System.IO.File.CreateText(sTempFile)
            sw1.WriteLine("use [" & Replace(objDatabase.Name, "]", "]]") & "]")
            sw1.WriteLine("GO")
            sw1.WriteLine("if exists(select * from sysobjects where name='qry_TonKhoTheoSoLuongChuan')")
            sw1.WriteLine("drop view qry_TonKhoTheoSoLuongChuan")
            sw1.WriteLine("      go")
            sw1.WriteLine("CREATE View qry_TonKhoTheoSoLuongChuan")
            sw1.WriteLine("AS")
            sw1.WriteLine("Select C.*,D.NgayNhap,D.NgayCT,D.SoCT,D.VAT_Seri,D.VAT_So,D.VAT_Ngay,D.SoPhieuLienKet,D.ViTri")
            ' With TyLeLonHon 1 the quantity is multiplied by TyLe, with 0 it is divided, and any
            ' other value leaves it unchanged: e.g. 3 units at TyLe 12 with TyLeLonHon 1 give
            ' SoLuongChuan 36, while with TyLeLonHon 0 they give 0.25. TyLeSoLuong holds TyLe or
            ' its reciprocal under the same rule.
            sw1.WriteLine("from (Select A.*,C.DVT as DVTChuan,TyLeSoLuong=case when TyLeLonHon=0 then 1/TyLe else TyLe end,SoLuongChuan=Case when TyLeLonHon=1 then SoLuong*TyLe when TyLeLonhon=0 then SoLuong/TyLe else SoLuong end, ")
            ' The unit price uses the same multiply or divide choice as the quantity.
            sw1.WriteLine("DonGiaChuan =Case when TyLeLonHon=1 then Dongia*TyLe when TyLeLonhon=0 then DonGia/TyLe else DonGia end")
            sw1.WriteLine("from PS_ChiTiet A left join (Select ID as VatTuID,DVT,1 as TyLe,1 as TyLeLonHon from DM_VatTu union all Select VatTuID,DVT,TyLe,TyleLonHon from DM_VatTu_DVT) B  on A.DVT=B.DVT and A.VattuID=B.VatTuID ")
            sw1.WriteLine("left join DM_VatTu C on A.VatTuID=C.ID ")
            ' Filtering on B.TyLe > 0 drops lines whose unit matches no unit of their item,
            ' because B.TyLe is then null, and it also keeps the divisions above away from zero.
            ' Only lines with both a warehouse and an item pass.
            sw1.WriteLine("where A.KhoHangID is not null and A.VatTuID is not null and B.TyLe>0) C inner join PS_ChungTu D ")
            ' The inner join on SoPhieu and Thang adds header fields and drops lines without a
            ' matching PS_ChungTu header.
            sw1.WriteLine("on C.SoPhieu=D.SoPhieu and C.Thang=D.Thang")
            sw1.WriteLine("GO")
            sw1.Flush()
            sw1.Close()
            ThucthiSQLFile(sTempFile, objDatabase.Name)

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Splits stock lines by side: a row with NoCo -1 when the debit account is flagged TKKho = 1,
    ''' and NoCo 1 when the credit account is. A transfer between two such accounts therefore
    ''' appears twice, once with each sign.
    ''' </summary>
    Private Sub qry_TonkhoTheoSoLuongChuan_TachNoCo(ByVal objDatabase As SQLDMO.Database)
        Try
            sTempFile = sTempPath + "qry_TonKhoTheoSoLuongChuan_TachNoCo.sql"
            sOutPutFile = sTempPath + "qry_TonKhoTheoSoLuongChuan_TachNoCo_report.txt"
            If System.IO.File.Exists(Khaibao.sTempFile) Then
                System.IO.File.Delete(sTempFile)
            End If
            Dim sw1 As System.IO.TextWriter = System.IO.File.CreateText(sTempFile)
            sw1.WriteLine("use [" & Replace(objDatabase.Name, "]", "]]") & "]")
            sw1.WriteLine("GO")
            sw1.WriteLine("if exists(select * from sysobjects where name='qry_TonKhoTheoSoLuongChuan_TachNoCo')")
            sw1.WriteLine("drop view qry_TonKhoTheoSoLuongChuan_TachNoCo")
            sw1.WriteLine("      go")
            sw1.WriteLine("CREATE View qry_TonKhoTheoSoLuongChuan_TachNoCo")
            sw1.WriteLine("AS")
            sw1.WriteLine("Select A.*,-1 as NoCo from qry_TonKhoTheoSoLuongChuan A where A.TkNoID in (Select SoHieu from DM_TaiKhoan where TKKho=1) union all Select A.*,1 as NoCo from qry_TonKhoTheoSoLuongChuan A where A.TkCoID in (Select SoHieu from DM_TaiKhoan where TKKho=1)")
            sw1.WriteLine("GO")
            sw1.Flush()
            sw1.Close()
            ThucthiSQLFile(sTempFile, objDatabase.Name)

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
#End Region
End Module
