''' <summary>
''' Creates or extends the prepaid-expense tables and recreates the report procedure
''' sp_rptPhanBoChiPhiTraTruoc in the given database. The table step runs before the procedure step,
''' because the procedure's query reads those tables. The procedure is written to a script in
''' sTempPath and run through ThucthiSQLFile in Khaibao. On Error Resume Next lets the remaining
''' statements run even when one fails.
''' </summary>
Module QuanLyChiPhiTraTruoc
    Public Sub ThuTuc_QuanLyChiPhiTraTruoc(ByVal objDatabase As SQLDMO.Database)
        On Error Resume Next
        CauTrucBang_ChiPhiTraTruoc(objDatabase)
        sp_rptPhanBoChiPhiTraTruoc(objDatabase)
    End Sub
    Private Sub CauTrucBang_ChiPhiTraTruoc(ByVal objDatabase As SQLDMO.Database)
        ' A failing ExecuteImmediate, such as Create Table on a table that already exists or Add
        ' on a column that already exists, is skipped and the next one runs. This lets the whole
        ' sequence be reapplied to an older database to bring its schema up to date.
        On Error Resume Next
        Dim strSQL As String
        strSQL = "Create Table PS_ChiPhiTraTruoc ( ID varchar(20) not null Constraint PK_PS_ChiPhiTraTruoc Primary key, " _
        & "TenChiPhiTraTruoc nvarchar(200) not null, " _
        & "LoaiChiPhiTraTruoc nvarchar(200) not null, " _
        & "NguyenGia Numeric(24,8), " _
        & "DaPhanBo Numeric(24,8), " _
        & "ThangPB smalldatetime, " _
        & "SoThangPB int, " _
        & "TkNoID varchar(20)," _
        & "TkCoID varchar(20)," _
        & "YeuToQuanLyID varchar(20)," _
        & "CongDoanID varchar(20), " _
        & "TyLePB_2 Numeric(24,8)," _
        & "TkNoID_2 varchar(20)," _
        & "YeuToQuanLyID_2 varchar(20), " _
        & "TyLePB_3 Numeric(24,8)," _
        & "TkNoID_3 varchar(20)," _
        & "YeuToQuanLyID_3 varchar(20), " _
        & "NoiDungPhanbo nvarchar(200), " _
        & "SoCT varchar(20)," _
        & "NgayNhap smalldatetime," _
        & "HetPB bit)"
        objDatabase.ExecuteImmediate(strSQL)

        strSQL = "Create Table PS_PhanBoChiPhiTraTruoc ( STT numeric(24,0) identity constraint PK_PS_PhanBoChiPhiTraTruoc primary key, " _
        & "Thang int, ChiPhiTraTruocID varchar(20) not null, " _
        & "NgayNhap smalldatetime, " _
        & "TkNoID varchar(20)," _
        & "TkCoID varchar(20), " _
        & "PhanBoPS Numeric(24,8), " _
        & "NoiDungPhanbo nvarchar(200), " _
        & "YeuToQuanLyID varchar(20), " _
        & "CongDoanID varchar(20))"
        objDatabase.ExecuteImmediate(strSQL)
        strSQL = "Create table DM_LoaiChiPhiTraTruoc(LoaiChiPhiTraTruoc nvarchar(100) " _
        & "not null constraint PK_DM_LoaiChiPhiTraTruoc Primary Key,GhiChu nvarchar(200))"
        objDatabase.ExecuteImmediate(strSQL, SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_Default)
        ' With ON UPDATE CASCADE, renaming a prepaid-expense ID carries the new ID into its
        ' allocation rows.
        objDatabase.ExecuteImmediate("Alter table PS_PhanBoChiPhiTraTruoc  Add Constraint FK_PS_PhanBoChiPhiTrTruoc_PS_ChiPhiTrTruoc " _
         & "Foreign key  (ChiPhiTraTruocID) REFERENCES PS_ChiPhiTraTruoc(ID) ON UPDATE CASCADE")
        objDatabase.ExecuteImmediate("Alter table PS_ChiTiet Add ChiPhiTraTruocID varchar(20)")
        objDatabase.ExecuteImmediate("go", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_Default)
        objDatabase.ExecuteImmediate("Alter Table PS_ChiphiTraTruoc Add TongSoThangPB int,SoThangDaPB int")
        ' Only rows whose TongSoThangPB is still null are filled in. Those are rows that existed
        ' before the column was added, so running this again leaves the rest alone.
        objDatabase.ExecuteImmediate("Update PS_ChiphiTraTruoc Set TongSoThangPB=SoThangPB,SoThangDaPB=0 where TongSoThangPB is null")

        objDatabase.ExecuteImmediate("Alter Table PS_ChiPhiTraTruoc Add PhanBoThang Numeric(24,8)")
        ' The monthly amount is the original cost divided by the total months, so NguyenGia 1200
        ' over 12 months gives 100. The TongSoThangPB>0 filter keeps a zero month count from being
        ' divided by.
        objDatabase.ExecuteImmediate("Update PS_ChiPhiTraTruoc set " _
                                        & "PhanBoThang=NguyenGia/TongSoThangPB where TongSoThangPB>0 and PhanBoThang is null")

        objDatabase.ExecuteImmediate("Alter table PS_ChiPhiTraTruoc Add SoPhieu varchar(20),Thang integer")


    End Sub
    Private Sub sp_rptPhanBoChiPhiTraTruoc(ByVal objDatabase As SQLDMO.Database)
        Try
            ' These are module-level globals in Khaibao, and ThucthiSQLFile reads sOutPutFile, so
            ' it must be set before that call.
            sTempFile = sTempPath & "sp_rptPhanBoChiPhiTraTruoc.sql"
            sOutPutFile = sTempPath & "sp_rptPhanBoChiPhiTraTruoc_report.txt"
            If IO.File.Exists(sTempFile) = True Then
                IO.File.Delete(sTempFile)
            End If
            Dim tW As IO.StreamWriter = IO.File.CreateText(sTempFile)
            ' Any "]" in the database name is doubled, so the bracketed name stays a single
            ' identifier.
            tW.WriteLine("use [" & Replace(objDatabase.Name, "]", "]]") & "]")
            tW.WriteLine("if exists(select * from sysobjects where name='sp_rptPhanBoChiPhiTraTruoc')")
            tW.WriteLine("drop proc sp_rptPhanBoChiPhiTraTruoc")
            ' osql treats "go" as a batch separator. CREATE PROCEDURE must start its own batch, so
            ' the drop has to run in an earlier batch.
            tW.WriteLine("go")
            tW.WriteLine("CREATE PROCEDURE sp_rptPhanBoChiPhiTraTruoc @TuNgay smalldatetime,@DenNgay smalldatetime")
            tW.WriteLine("AS")
            ' TongPhanBoDK sums the allocations for months before the month of @TuNgay.
            ' TongPhanBoPS sums the months from @TuNgay through @DenNgay. Only month numbers are
            ' compared, not years: with March to May, Thang 1–2 counts as opening and 3–5 as the
            ' period.
            tW.WriteLine("SELECT   A.*,(Select sum(case when Thang<Month(@TuNgay) then PhanBoPS else 0 end) from PS_PhanBoChiPhiTraTruoc " _
                         & " where ChiPhiTraTruocID=A.ID) as TongPhanBoDK,(Select sum(case when Thang>=Month(@Tungay) and " _
                         & "Thang<=Month(@DenNgay) then PhanBoPS else 0 end) from PS_PhanBoChiPhiTraTruoc " _
                         & " where ChiPhiTraTruocID=A.ID) as TongPhanBoPS " _
                         & " FROM PS_ChiPhiTraTruoc A order by A.ID")
            tW.WriteLine("GO")
            tW.Flush()
            ' The writer is closed before osql runs, so the script on disk is complete when osql
            ' reads it.
            tW.Close()
            ThucthiSQLFile(sTempFile, objDatabase.Name)
        Catch ex As Exception
            MsgBox(ex.Message)
            Exit Sub
        End Try
    End Sub
End Module
