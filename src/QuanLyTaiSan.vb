' Upgrades an asset-management database in place. The entry routine first extends the asset,
' history and depreciation tables, then rewrites three report procedures and a lock trigger on
' PS_KhauHao. The schema step runs raw statements through SQLDMO and passes over errors, so a
' rerun skips changes that are already in place. Each later routine writes a script to a temporary
' file and runs it with ThucthiSQLFile. The file paths are kept in shared variables, so each
' routine overwrites the paths the previous one set.
Imports GeneralObject
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Module QuanLyTaiSan
    ''' <summary>
    ''' The schema step runs first because the procedures read columns and a table that it creates.
    ''' With On Error Resume Next, a failing step does not stop the steps after it.
    ''' </summary>
    Public Sub ThuTuc_QuanLyTaiSan(ByVal objDatabase As SQLDMO.Database)
        On Error Resume Next
        CauTrucBang_TaiSan(objDatabase)
        sp_rptKhauHao(objDatabase)
        sp_rptKhauHaoTongHop(objDatabase)
        sp_rptBangPhanboTaiSan(objDatabase)
        trg_KhauhaoTS(objDatabase)

    End Sub
    Private Sub CauTrucBang_TaiSan(ByVal objDatabase As SQLDMO.Database)
        ' Each statement is sent with ContinueOnError, and On Error Resume Next catches what is
        ' still raised. On a database that is already upgraded, ALTER ADD and CREATE TABLE fail
        ' and are passed over, so the routine can run repeatedly.
        On Error Resume Next
        objDatabase.ExecuteImmediate(" ALTER TABLE [dbo].[PS_Taisan] Add [LoaiTien] varchar(10) not null default 'VND', TyGia Numeric(24,8) not null default 1,DonGiaNT Numeric(24,8),NguyenGiaNT Numeric(24,8)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate(" ALTER TABLE [dbo].[PS_TaiSan] Add YeuToQuanLyID varchar(20),YeuToQuanLyID2 varchar(20),YeuToQuanLyID3 varchar(20)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate(" ALTER TABLE [dbo].[PS_TaiSan] Add TacDong nvarchar(50),TinhTrangHienTai nvarchar(50),NgayTacDong smalldatetime,NoiDung nvarchar(200)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' This update and the next have no null filter, so on every run they set TacDong and
        ' TinhTrangHienTai again on every row, based on HetKH alone. A HetKH of 0 or null counts
        ' as in use, and 1 as stopped depreciation.
        objDatabase.ExecuteImmediate(" Update PS_TaiSan set TacDong=N'Ghi tăng',TinhTrangHienTai=N'Đang dùng' where HetKH=0 or HetKH is null", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate(" Update PS_TaiSan set TacDong=N'Ghi tăng',TinhTrangHienTai=N'Ngưng khấu hao' where HetKH=1", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' Existing rows get their event date from ThangKH. Only null dates are filled, so dates
        ' set later are kept.
        objDatabase.ExecuteImmediate("Update PS_TaiSan set NgayTacDong=ThangKH where NgayTacDong is null", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Update PS_TaiSan set NoiDung=N'Ghi tăng tài sản,công cụ dụng cụ' where NoiDung is null", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' SELECT INTO copies every current asset row into a new history table. Once that table
        ' exists the statement fails, so the copy happens only on the first run. Because of this,
        ' every column added afterwards is added to PS_TaiSan and to PS_TaiSan_TacDong separately.
        objDatabase.ExecuteImmediate(" Select * into PS_TaiSan_TacDong from PS_TaiSan", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' Every ID in the history table must exist in PS_TaiSan. ON UPDATE CASCADE carries a
        ' changed asset ID over to its history rows.
        objDatabase.ExecuteImmediate("ALTER TABLE PS_TaiSan_TacDong ADD CONSTRAINT FK_PS_TaiSan_TacDong_PS_TaiSan FOREIGN KEY (ID) REFERENCES PS_TaiSan(ID) ON UPDATE CASCADE", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        'thêm trường
        objDatabase.ExecuteImmediate(" ALTER TABLE [dbo].[PS_KhauHao] Add YeuToQuanLyID varchar(20)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table DM_NhomTaiSan Add LoaihinhTaisan nvarchar(100)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table PS_TaiSan Add SoCT varchar(20)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("go")
        objDatabase.ExecuteImmediate("Alter Table PS_TaiSan_TacDong Add SoCT varchar(20)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("go")
        objDatabase.ExecuteImmediate("Alter table PS_ChiTiet Add TaiSanID varchar(20)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("go")
        objDatabase.ExecuteImmediate("Alter table PS_TaiSan Add CongDoanID varchar(20)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter table PS_TaiSan_TacDong Add CongDoanID varchar(20)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter table PS_KhauHao Add CongDoanID varchar(20)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter table PS_TaiSan Add TaiSanVoHinh bit", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter table PS_TaiSan_TacDong Add TaiSanVoHinh bit", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Create Table DM_NguonGocTaiSan(NguonGocTaiSan nvarchar(100) not null constraint PK_DM_NguonGoc Primary key)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Create Table DM_LyDoGiamTaiSan(LyDoGiamTaiSan nvarchar(100) not null constraint PK_DM_LydoGiamTaiSan Primary key)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter table PS_TaiSan Add NguonGocTaiSan nvarchar(100)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter table PS_TaiSan_TacDong Add NguonGocTaiSan nvarchar(100)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table PS_TaiSan Add LyDoGiamTaiSan nvarchar(100)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table PS_TaiSan_TacDong Add LyDoGiamTaiSan nvarchar(100)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' In the history table an asset ID repeats once per recorded change, so an identity STT
        ' becomes the primary key in its place.
        objDatabase.ExecuteImmediate("Alter Table PS_TaiSan_TacDong Add STT numeric(24,0) identity constraint PK_TaiSan_TacDong Primary Key", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table PS_TaiSan Add TongSoThangKH int,SoThangDaKH int", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' Seeds the total-months field from SoThangKH and starts the months already depreciated at
        ' 0. Rows that already hold a total are left alone.
        objDatabase.ExecuteImmediate("Update PS_TaiSan Set TongSoThangKH=SoThangKH,SoThangDaKH=0 where TongSoThangKH is null", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table PS_TaiSan_TacDong Add TongSoThangKH int,SoThangDaKH int", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Update PS_TaiSan_TacDong Set TongSoThangKH=SoThangKH,SoThangDaKH=0 where TongSoThangKH is null", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table PS_TaiSan Add KhauHaoThang Numeric(24,8)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' Monthly depreciation is straight-line. For example, a NguyenGia of 120,000,000 with
        ' TongSoThangKH of 60 gives 2,000,000. The >0 test avoids dividing by zero, and rows with
        ' a null or zero total keep a null KhauHaoThang.
        objDatabase.ExecuteImmediate("Update PS_TaiSan set KhauHaoThang=NguyenGia/TongSoThangKH where TongSoThangKH>0 and KhauHaoThang is null", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        objDatabase.ExecuteImmediate("Alter Table PS_TaiSan_TacDong Add KhauHaoThang Numeric(24,8)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Update PS_TaiSan_TacDong set KhauHaoThang=NguyenGia/TongSoThangKH where TongSoThangKH>0 and KhauHaoThang is null", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        objDatabase.ExecuteImmediate("Alter table PS_Taisan Add SoPhieu varchar(20),Thang integer", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter table PS_Taisan_TacDong Add SoPhieu varchar(20),Thang integer", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' The old primary key is dropped first because a table holds only one primary key. The
        ' identity STT below then takes its place.
        objDatabase.ExecuteImmediate("Alter Table PS_KhauHao Drop constraint PK_PS_KhauHao_1", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table PS_KhauHao Add STT numeric(24,0) identity constraint PK_PS_KhauHao Primary Key", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table PS_KhauHao Add MaCty varchar(20),TenCty nvarchar(200)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' Blank company codes and names are filled from the first row Sys_ThongTinKhachHang
        ' returns. No ORDER BY is given, so with several rows the choice of row is not fixed.
        objDatabase.ExecuteImmediate("Update PS_KhauHao set MaCty=(Select Top 1 MaCty from Sys_ThongTinKhachHang) where MaCty is null or MaCty=''", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Update PS_KhauHao set TenCty=(Select Top 1 TenCty from Sys_ThongTinKhachHang) where TenCty is null or TenCty=''", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
    End Sub
    Private Sub sp_rptKhauHao(ByVal objDatabase As SQLDMO.Database)
        Try
            sTempFile = sTempPath & "sp_rptKhauHao.sql"
            sOutPutFile = sTempPath & "sp_rptKhauHao_report.txt"
            If File.Exists(sTempFile) Then File.Delete(sTempFile)
            Dim F As StreamWriter
            F = File.CreateText(sTempFile)
            ' Doubling ] keeps the name valid inside brackets. For example, a database named a]b
            ' becomes [a]]b].
            F.WriteLine("use [" & objDatabase.Name.Replace("]", "]]") & "]")
            ' Dropping an existing procedure before CREATE makes a rerun replace it. The following
            ' go is needed because CREATE PROCEDURE must start its own batch.
            F.WriteLine("if exists(select * from sysobjects where name='sp_rptKhauHao')")
            F.WriteLine("drop proc sp_rptKhauHao")
            F.WriteLine("go")
            F.WriteLine("CREATE PROCEDURE sp_rptKhauHao")
            F.WriteLine("AS")
            ' PS_TaiSan is on the preserved side of both right joins, so an asset lacking a type
            ' or managing unit still appears. The left join to PS_KhauHao gives one row per asset
            ' per depreciation month. An asset with no depreciation appears once with a null
            ' month, and that row sorts first.
            F.WriteLine("SELECT     C.LoaiHinhTaiSan,C.TenNhomTaiSan, D.TenDonViQuanLy, A.Thang, A.KhauHaoPS, B.*, E.NguyenGiaToiThieu, E.LoaiTaiSanEng FROM         DM_DonViQuanLy D RIGHT OUTER JOIN DM_LoaiTaiSan E RIGHT OUTER JOIN PS_TaiSan B ON E.LoaiTaiSan = B.LoaiTaiSan ON D.ID = B.DonViQuanLyID LEFT OUTER JOIN DM_NhomTaiSan C ON B.NhomTaiSanID = C.ID LEFT OUTER JOIN PS_KhauHao A ON B.ID = A.TaiSanID order by A.Thang,A.TaiSanID")
            F.WriteLine("GO")
            F.WriteLine("GO")
            F.Flush()
            F.Close()
            ThucthiSQLFile(sTempFile, objDatabase.Name)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    Private Sub sp_rptKhauHaoTongHop(ByVal objDatabase As SQLDMO.Database)
        Try
            sTempFile = sTempPath & "sp_rptKhauHaoTongHop.sql"
            sOutPutFile = sTempPath & "sp_rptKhauHaoTongHop_report.txt"
            If File.Exists(sTempFile) Then File.Delete(sTempFile)
            Dim F As StreamWriter
            F = File.CreateText(sTempFile)
            F.WriteLine("use [" & objDatabase.Name.Replace("]", "]]") & "]")
            F.WriteLine("if exists(select * from sysobjects where name='sp_rptKhauHaoTongHop')")
            F.WriteLine("drop proc sp_rptKhauHaoTongHop")
            F.WriteLine("go")
            F.WriteLine("CREATE PROCEDURE sp_rptKhauHaoTongHop @TuNgay datetime,@DenNgay datetime")
            F.WriteLine("AS")
            ' X sums depreciation per asset up to the month of @DenNgay. Months before the month
            ' of @TuNgay go to the opening total, and the rest to the period total. Only month
            ' numbers are compared, not years. For example, with @TuNgay in April and @DenNgay in
            ' June, months 1 to 3 are opening, 4 to 6 are period, and 7 onwards are dropped.
            F.WriteLine("Select X.*,Y.* from (Select TaiSanID,sum(case when Thang<Month(@TuNgay) then KhauHaoPS else 0 end)")
            F.WriteLine("as TongKhauHaoDK,sum(case when Thang>=Month(@Tungay) then KhauHaoPS else 0 end) as TongKhauHaoPS")
            F.WriteLine("from PS_KhauHao A where" & vbTab & "Thang<=Month(@DenNgay) group by A.TaiSanID) X")
            F.WriteLine("right join (SELECT C.LoaiHinhTaiSan,C.TenNhomTaiSan, D.TenDonViQuanLy,B.*, E.NguyenGiaToiThieu, E.LoaiTaiSanEng")
            F.WriteLine("FROM         DM_DonViQuanLy D RIGHT OUTER JOIN")
            F.WriteLine("DM_LoaiTaiSan E RIGHT OUTER JOIN")
            ' Opening cost is NguyenGia from the latest history row strictly before @TuNgay, and
            ' closing cost from the latest row on or before @DenNgay. TOP 1 picks one row when
            ' several share that date. The right join keeps assets with no depreciation rows, with
            ' null X columns. The final filter drops assets whose cost is zero or missing at both
            ' ends.
            F.WriteLine("(select *,(Select Top 1 NguyenGia from PS_TaiSan_TacDong B where ID=A.ID and NgayTacDong=(Select Max(NgayTacDong) from PS_TaiSan_TacDong where ID=B.ID and NgayTacDong<@TuNgay)) NguyenGiaDauKy,(Select Top 1 NguyenGia from PS_TaiSan_TacDong B where ID=A.ID and NgayTacDong=(Select Max(NgayTacDong) from PS_TaiSan_TacDong where ID=B.ID and NgayTacDong<=@DenNgay)) NguyenGiaCuoiKy  from PS_TaiSan A) B ON E.LoaiTaiSan = B.LoaiTaiSan  ON D.ID = B.DonViQuanLyID LEFT OUTER JOIN DM_NhomTaiSan C ON B.NhomTaiSanID = C.ID) Y on X.TaiSanID=Y.ID where not ((NguyenGiaDauKy=0 or NguyengiaDauKy is null) and (NguyengiaCuoiKy=0 or NguyenGiaCuoiKy is null))")
            F.WriteLine("GO")
            F.Flush()
            F.Close()
            ThucthiSQLFile(sTempFile, objDatabase.Name)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    Private Sub sp_rptBangPhanboTaiSan(ByVal objDatabase As SQLDMO.Database)
        Try
            sTempFile = sTempPath & "sp_rptBangPhanBoTaiSan.sql"
            sOutPutFile = sTempPath & "sp_rptBangPhanBoTaiSan_report.txt"
            If File.Exists(sTempFile) Then File.Delete(sTempFile)
            Dim F As StreamWriter
            F = File.CreateText(sTempFile)
            F.WriteLine("use [" & objDatabase.Name.Replace("]", "]]") & "]")
            F.WriteLine("if exists(select * from sysobjects where name='sp_rptBangPhanBoTaiSan')")
            F.WriteLine("drop proc sp_rptBangPhanBoTaiSan")
            F.WriteLine("go")
            F.WriteLine("CREATE PROCEDURE sp_rptBangPhanBoTaiSan @TuNgay smalldatetime,@DenNgay smalldatetime")
            F.WriteLine("AS")
            ' Both totals are correlated subqueries per asset. Opening covers months before the
            ' month of @TuNgay, and period covers months from that month through the month of
            ' @DenNgay. An asset with no depreciation rows gets null in both. The left join keeps
            ' assets that have no matching type.
            F.WriteLine("SELECT   A.*,B.LoaiTaiSanEng,(Select sum(case when Thang<Month(@TuNgay) then KhauHaoPS else 0 end) from PS_KhauHao  where TaiSanID=A.ID) as TongKhauHaoDK,(Select sum(case when Thang>=Month(@Tungay) and Thang<=Month(@DenNgay) then KhauHaoPS else 0 end) from PS_KhauHao  where TaiSanID=A.ID) as TongKhauHaoPS  FROM PS_TaiSan A  left join DM_LoaiTaiSan B on A.LoaiTaiSan=B.LoaiTaiSan order by A.ID")
            F.WriteLine("GO")
            F.WriteLine("GO")
            F.Flush()
            F.Close()
            ThucthiSQLFile(sTempFile, objDatabase.Name)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Writes and installs a trigger that blocks deleting, adding or changing depreciation rows
    ''' whose month is closed in Sys_KhoaSo.
    ''' </summary>
    Private Sub trg_KhauhaoTS(ByVal objDatabase As SQLDMO.Database)
        Try
            sTempFile = sTempPath & "trg_KhauhaoTS.sql"
            sOutPutFile = sTempPath & "trg_KhauhaoTS_report.txt"
            If File.Exists(sTempFile) Then File.Delete(sTempFile)
            Dim F As StreamWriter
            F = File.CreateText(sTempFile)
            F.WriteLine("use [" & objDatabase.Name.Replace("]", "]]") & "]")
            F.WriteLine("IF EXISTS (SELECT name FROM sysobjects WHERE name = N'trg_KhauhaoTS' AND type = 'TR')")
            F.WriteLine("DROP TRIGGER trg_KhauhaoTS")
            F.WriteLine("GO")
            ' An UPDATE fills both deleted and inserted, so both the old and the new month are
            ' checked against Sys_KhoaSo, for every row of the statement: @Thang takes a closed month
            ' among them, or null when there is none. Severity 16 with ROLLBACK undoes the whole
            ' statement, so nothing in a closed month changes.
            F.WriteLine("CREATE TRIGGER trg_KhauhaoTS ON PS_KhauHao FOR DELETE, INSERT, UPDATE ")
            F.WriteLine("AS ")
            F.WriteLine("BEGIN")
            F.WriteLine("declare @Thang " & vbTab & vbTab & "int")
            F.WriteLine("declare @Message " & vbTab & vbTab & "nvarchar(100)")
            F.WriteLine("--trường hợp xóa")
            F.WriteLine("if exists(Select * from deleted)")
            F.WriteLine("begin")
            ' max(Thang) picks the highest closed month in the affected rows, which the message
            ' then reports. When none is closed, @Thang is null and the exists test below matches
            ' nothing, so the change goes through.
            F.WriteLine("select @Thang=max(Thang) from deleted where Thang in (Select Thang from Sys_KhoaSo where KhoaSo=1)")
            F.WriteLine("if exists(Select KhoaSo from Sys_KhoaSo where Thang=@Thang and KhoaSo=1)")
            F.WriteLine("  Begin")
            ' cast to varchar(2) fits month numbers up to 99, which covers months 1 to 12.
            F.WriteLine("  Set @Message=N'Thang ' + cast(@Thang as varchar(2)) + N' da khoa so.Vui long mo khoa so de dieu chinh du lieu'")
            F.WriteLine("RAISERROR (@Message, 16, 1)")
            F.WriteLine("ROLLBACK TRANSACTION")
            F.WriteLine("End")
            F.WriteLine("End")
            F.WriteLine("--trường hợp thêm,thay đổi")
            F.WriteLine("if exists(Select * from inserted)")
            F.WriteLine("  begin")
            ' This repeats the closed-month check on the new rows. An UPDATE is checked here as
            ' well as in the delete branch, so moving a row into a closed month is also rejected.
            F.WriteLine("select @Thang=max(Thang) from inserted where Thang in (Select Thang from Sys_KhoaSo where KhoaSo=1)")
            F.WriteLine("if exists(Select KhoaSo from Sys_KhoaSo where Thang=@Thang and KhoaSo=1)")
            F.WriteLine("Begin")
            F.WriteLine("  Set @Message=N'Thang ' + cast(@Thang as varchar(2)) + N' da khoa so.Vui long mo khoa so de dieu chinh du lieu'")
            F.WriteLine("RAISERROR (@Message, 16, 1)")
            F.WriteLine("ROLLBACK TRANSACTION")
            F.WriteLine("End")
            F.WriteLine("End")
            F.WriteLine("End")
            F.WriteLine("GO")
            F.Flush()
            F.Close()
            ThucthiSQLFile(sTempFile, objDatabase.Name)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
End Module
