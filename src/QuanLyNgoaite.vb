''' <summary>
''' ThuTuc_QuanLyNgoaite first calls QuanLyBang to create the tables, then trg_XoaNgoaiTeNhap to
''' create the trigger; this order matters because the trigger is declared on PS_NgoaiTeNhap.
''' QuanLyBang adds TKNgoaiTe to DM_TaiKhoan, creates PS_NgoaiTeNhap keyed by Thang and SoPhieu, and
''' creates PS_NgoaiTeXuat, whose rows each link two PS_NgoaiTeNhap rows. The trigger is written to
''' a script file under the shared sTempPath and run through ThucthiSQLFile.
''' </summary>
Module QuanLyNgoaite
    Public Sub ThuTuc_QuanLyNgoaite(ByVal objDatabase As SQLDMO.Database)
        QuanLyBang(objDatabase)
        trg_XoaNgoaiTeNhap(objDatabase)
    End Sub

    Public Sub QuanLyBang(ByVal objDatabase As SQLDMO.Database)
        On Error Resume Next
        ' NOT NULL with default 0, so every existing account starts with 0.
        objDatabase.ExecuteImmediate("ALTER TABLE DM_TaiKhoan Add TKNgoaiTe bit not null default 0 ", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("go", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ''Table Ngoai te dung de luu thong tin hach toan khi phat hanh phieu nhap ban xuat 
        objDatabase.ExecuteImmediate("CREATE TABLE [dbo].[PS_NgoaiTeNhap] ([Thang] [int] NOT NULL ,[SoPhieu] [varchar] (20) NOT NULL ,[NgayNhap] [smalldatetime] NOT NULL ,[SoCT] [nvarchar] (50) not NULL ,[NgayCT] [smalldatetime] NOT NULL ,[PhatSinhNT] Numeric(24,8) NULL ,[XuatBanNgayNT] Numeric(24,8) NULL ,[TKID] [varchar] (20) NULL ,[LoaiTien] [varchar] (20) NULL ,[TyGiaHoaDon] Numeric(24,8) NULL,[ID] [numeric] (24,0) IDENTITY (1, 1) constraint PK_PS_NgoaiTeNhap Primary key ([Thang],[SoPhieu])) ON [PRIMARY]", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_Default)
        ' The four-part key allows one row per pair of receipt and issue vouchers.
        objDatabase.ExecuteImmediate("CREATE TABLE [dbo].[PS_NgoaiTeXuat] ([SoPhieuNhap] [varchar] (20)  NOT NULL ,[ThangNhap] [int] NOT NULL ,[SoPhieuXuat] [varchar] (20) NOT NULL ,[ThangXuat] [int] NOT NULL ,[NgayXuat] [datetime] NULL ,[SoTienXuatNT] Numeric(24,8) NULL,[TyGia] Numeric(24,8) NULL constraint PK_PS_NgoaiTeXuat Primary key ([ThangNhap],[SoPhieuNhap],[ThangXuat],[SoPhieuXuat])) ON [PRIMARY]", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_Default)
        ' Both foreign keys point at PS_NgoaiTeNhap: one through the receipt pair and one through
        ' the issue pair, each cascading on delete and update.
        objDatabase.ExecuteImmediate("ALTER TABLE [dbo].[PS_NgoaiTeXuat] ADD  constraint FK_PS_NgoaiTeXuat_PS_NgoaiTeNhap  FOREIGN KEY ([ThangNhap],[SoPhieuNhap]) REFERENCES [dbo].[PS_NgoaiTeNhap]  ([Thang],[SoPhieu]) ON DELETE CASCADE ON UPDATE CASCADE,  constraint FK_PS_NgoaiTeXuat_PS_NgoaiTeNhap_2  FOREIGN KEY ([ThangXuat],[SoPhieuXuat]) REFERENCES [dbo].[PS_NgoaiTeNhap]  ([Thang],[SoPhieu]) ON DELETE CASCADE ON UPDATE CASCADE", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("GO", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_Default)
    End Sub

    Private Sub trg_XoaNgoaiTeNhap(ByVal objDatabase As SQLDMO.Database)
        Try
            sTempFile = sTempPath & "trg_XoaNgoaiTeNhap.sql"
            sOutPutFile = sTempPath & "trg_XoaNgoaiTeNhap_report.txt"

            ' Removes any script left from an earlier run before a new one is written.
            If System.IO.File.Exists(sTempFile) Then System.IO.File.Delete(sTempFile)
            Dim objFileUpdate As System.IO.StreamWriter = System.IO.File.CreateText(sTempFile)
            ' Switches to the target database so the script's statements run against it.
            objFileUpdate.WriteLine("use " & objDatabase.Name)
            ' Dropping an existing trigger first lets the CREATE below succeed on repeat runs.
            objFileUpdate.WriteLine("IF EXISTS (SELECT name FROM sysobjects WHERE name = N'trg_XoaNgoaiTeNhap' AND type = 'TR')")
            objFileUpdate.WriteLine("DROP TRIGGER trg_XoaNgoaiTeNhap")
            ' CREATE TRIGGER must start its own batch in T-SQL, so GO ends the batch holding the
            ' drop.
            objFileUpdate.WriteLine("GO")
            objFileUpdate.WriteLine("CREATE TRIGGER trg_XoaNgoaiTeNhap ON PS_NgoaiTeNhap FOR DELETE ")
            objFileUpdate.WriteLine("AS")
            objFileUpdate.WriteLine("Begin")
            ' Removes link rows where the deleted voucher, matched on SoPhieu and Thang, appears on
            ' either the receipt or the issue side.
            objFileUpdate.WriteLine("Delete A from PS_NgoaiTeXuat A inner join deleted D on (A.SophieuNhap=D.SoPhieu and A.ThangNhap=D.Thang) or (A.SophieuXuat=D.SoPhieu and A.ThangXuat=D.Thang)")
            objFileUpdate.WriteLine("End")
            objFileUpdate.WriteLine("GO")
            ' The file is flushed and closed so the complete script is on disk before
            ' ThucthiSQLFile reads it.
            objFileUpdate.Flush()
            objFileUpdate.Close()
            ThucthiSQLFile(sTempFile, objDatabase.Name)
        Catch ex As Exception
            ' Any exception from writing or running the script is shown in a message box and not
            ' passed on to the caller.
            MsgBox(ex.Message)
        End Try
    End Sub

End Module
