' Adds off-balance-sheet account vouchers: a header table keyed by month and voucher number, a
' detail table tied to it, and an encrypted report procedure that lists header and detail rows
' together. ThuTuc_QuanLyQuanLyTaiKhoanNgoaiBang builds the tables first and then the procedure
' that reads them. Table setup skips any failing statement. The procedure is written to a script
' file under sTempPath and passed to ThucthiSQLFile with the database name.
Imports GeneralObject

Module QuanLyTaiKhoanNgoaiBang
    Public Sub ThuTuc_QuanLyQuanLyTaiKhoanNgoaiBang(ByVal objDatabase As SQLDMO.Database)
        Call CauTrucBangQuanLyTaiKhoanNgoaiBang(objDatabase)
        Call sp_rptBaoCaoTaiKhoanNgoaiBang(objDatabase)
    End Sub
    Public Sub CauTrucBangQuanLyTaiKhoanNgoaiBang(ByVal objDatabase As SQLDMO.Database)
        On Error Resume Next
        Dim sSQL As String
        ' The primary key is (Thang, SoPhieu), so the same voucher number may recur in different
        ' months but not twice in one month.
        sSQL = "CREATE TABLE [dbo].[PS_TaiKhoanNgoaiBang] ([SoPhieu] [varchar] (20) not null,Thang integer not null,SoCT varchar(20),[NgayNhap] [smalldatetime],[NoiDung] [nvarchar] (200),[ViTri] [numeric] (24,0),[ViTri_SoCT] [numeric] (24,0),TinhTrang integer,[UserID] [nvarchar] (20),ThoiGianNhap smalldatetime,UserChinhSuaID nvarchar(20),ThoiGianChinhSua smalldatetime Constraint PK_PS_TaiKhoanNgoaiBang PRIMARY KEY ([Thang],[SoPhieu]) ON [PRIMARY])"
        objDatabase.ExecuteImmediate(sSQL, SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        sSQL = "CREATE TABLE [dbo].[PS_TaiKhoanNgoaiBangChiTiet] ([STT] [numeric] (24,0) IDENTITY (1, 1) NOT NULL constraint PK_PS_TaiKhoanNgoaiBangChiTiet Primary Key,[SoPhieu] [varchar] (20) not null,Thang integer not null,[TKID] [varchar] (20),TenTaiKhoan nvarchar(200),[GhiGiam] bit,[LoaiTien] [varchar] (20),[TyGia] numeric(24,8),[PhatSinhNT] Numeric(24,8),[PhatSinh] Numeric(24,8)) ON [PRIMARY]"
        objDatabase.ExecuteImmediate(sSQL, SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' The foreign key is added only after both tables exist. ON DELETE CASCADE removes a
        ' voucher's detail rows along with it, and ON UPDATE CASCADE carries a changed SoPhieu or
        ' Thang into them.
        objDatabase.ExecuteImmediate("ALTER TABLE [dbo].[PS_TaiKhoanNgoaiBangChiTiet] ADD  constraint FK_PS_TaiKhoanNgoaiBangChiTiet_PS_TaiKhoanNgoaiBang  FOREIGN KEY (SoPhieu,Thang) REFERENCES [dbo].[PS_TaiKhoanNgoaiBang]  (SoPhieu,Thang) ON DELETE CASCADE  ON UPDATE CASCADE ", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        objDatabase.ExecuteImmediate("GO")
        objDatabase.ExecuteImmediate("Alter Table PS_TaiKhoanNgoaiBangChiTiet Add TyGiaNhoHon bit", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

    End Sub
    Private Sub sp_rptBaoCaoTaiKhoanNgoaiBang(ByVal objDatabase As SQLDMO.Database)
        Try
            sTempFile = sTempPath & "sp_rptBaoCaoTaiKhoanNgoaiBang.sql"
            sOutPutFile = sTempPath & "sp_rptBaoCaoTaiKhoanNgoaiBang_report.txt"
            If System.IO.File.Exists(sTempFile) Then System.IO.File.Delete(sTempFile)
            Dim sw As System.IO.StreamWriter = System.IO.File.CreateText(sTempFile)
            sw.WriteLine("use [" & Replace(objDatabase.Name, "]", "]]") & "]")
            ' type = 'P' limits the drop to a stored procedure with this name.
            sw.WriteLine("IF EXISTS (SELECT name FROM sysobjects WHERE name = N'sp_rptBaoCaoTaiKhoanNgoaiBang'  AND type = 'P')")
            sw.WriteLine("DROP PROCEDURE sp_rptBaoCaoTaiKhoanNgoaiBang")
            sw.WriteLine("GO")
            sw.WriteLine("CREATE PROCEDURE sp_rptBaoCaoTaiKhoanNgoaiBang")
            ' WITH ENCRYPTION stores the procedure text in encrypted form, so its source cannot be
            ' read back from the catalogue.
            sw.WriteLine("With encryption")
            sw.WriteLine("AS")
            sw.WriteLine("declare @Sql nvarchar(800)")
            ' The query runs as dynamic SQL held in an nvarchar(800), so any change must keep it
            ' within 800 characters. Headers with no NgayNhap are excluded. The left joins keep
            ' detail rows whose currency or account has no catalogue match, leaving TenLoaiTien or
            ' TenTKEng NULL.
            sw.WriteLine("Set @Sql='Select A.*,B.TenLoaiTien,C.TenEng as TenTKEng from (SELECT A.*,B.TKID,B.TenTaiKhoan,B.GhiGiam,B.LoaiTien,B.TyGia,B.PhatSinhNT,B.PhatSinh from PS_TaiKhoanNgoaiBang A inner join PS_TaiKhoanNgoaiBangchiTiet B on A.SoPhieu=B.SoPhieu  and A.Thang=B.Thang  where NgayNhap is not null ) A left join DM_LoaiTien B on A.LoaiTien=B.ID  left join DM_TaiKhoan C on A.TKID=C.SoHieu'")
            sw.WriteLine("exec(@Sql)")
            sw.WriteLine("GO")
            sw.Flush()
            sw.Close()
            Call ThucthiSQLFile(sTempFile, objDatabase.Name)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

End Module
