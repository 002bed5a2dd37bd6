' Adds loan-contract tracking to the accounting database. It creates or extends the loan and
' monthly-interest tables, links ledger lines to a contract, and installs three report stored
' procedures that read them. ThuTuc_QuanLyQuy runs the table setup first, which adds columns such
' as KheuocID and DaVay that the procedures' SQL reads, then the three report builders in turn.
' Each builder writes a T-SQL script to a file under sTempPath, reusing the shared sTempFile and
' sOutPutFile variables, and hands the file and database name to ThucthiSQLFile. A failure in one
' builder is shown in a message box, and the next builder still runs.
Imports GeneralObject

Module QuanLyQuy

    Public Sub ThuTuc_QuanLyQuy(ByVal objDatabase As SQLDMO.Database)
        Call CauTrucBang_QuanLyQuy(objDatabase)
        Call sp_rptKheUocChoVay(objDatabase)
        Call sp_rptKheUocChoVay_ChiTiet(objDatabase)
        Call sp_rptKheUocChoVay_LaiSuat(objDatabase)
    End Sub
    ''' <summary>
    ''' Columns are added in successive ALTERs after the CREATE. On a new database they all run; on
    ''' one that already has them, each failing statement is skipped under On Error Resume Next, so
    ''' the final layout is the same either way.
    ''' </summary>
    Private Sub CauTrucBang_QuanLyQuy(ByVal objDatabase As SQLDMO.Database)
        On Error Resume Next

        objDatabase.ExecuteImmediate("Create Table DM_KheUocChoVay( ID varchar(20) not null constraint PK_DM_KheUocChoVay primary key ,SoKheUoc varchar(20),TenKheUoc nvarchar(200),TenKheUocEng nvarchar(200),TienVay Numeric(24,8),TienVayNT Numeric(24,8),LoaiTien varchar(10),NgayVay smalldatetime,LaiSuatThang Numeric(24,8),NgayDaoHan smalldatetime,Laisuatquahan Numeric(24,8),TaiKhoanVay varchar(20),GhiChu nvarchar(100)) on [Primary]", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("go", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter table DM_KheUocChoVay Add  DaVay Numeric(24,8),DaVayNT Numeric(24,8),DaThanhToan Numeric(24,8),DaThanhToanNT Numeric(24,8)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' KheuocID on PS_ChiTiet ties a ledger line to a DM_KheUocChoVay row by its ID; the report
        ' procedures below filter and join on it.
        objDatabase.ExecuteImmediate("Alter Table PS_ChiTiet add KheuocID varchar(20)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("go", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table DM_NoiDungChungTu Add TheoKheUoc bit", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("go", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table DM_KheUocChoVay Add TyGia Numeric(24,8)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)

        objDatabase.ExecuteImmediate("Create Table DM_LaiSuatThang( ID numeric(24,0) identity constraint PK_DM_LaiSuatThang primary key ,KheUocID varchar(20) not null,DauThang Numeric(24,8),DauThangNT Numeric(24,8),SoTienTra Numeric(24,8),SoTienTraNT Numeric(24,8),NgayTra smalldatetime,DuNo Numeric(24,8),DuNoNT Numeric(24,8),TuNgay smalldatetime,DenNgay smalldatetime,SoNgay int,LaiSuatNgay Numeric(24,8),SoTienLai Numeric(24,8),SoTienLaiNT Numeric(24,8)) on [Primary]", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("go", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table DM_KheUocChoVay Add TSTC nvarchar(200),ChuTS nvarchar(100),NguoiVay nvarchar(100),NganHangChoVay nvarchar(200)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' Sets LaiSuatNgay to numeric(24,8) again, so a table whose column has another type is
        ' brought to the type the CREATE uses.
        objDatabase.ExecuteImmediate("Alter table DM_LaiSuatThang Alter column LaiSuatNgay numeric(24,8)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table DM_KheUocChoVay Add TKThanhToan varchar(20),TKChiPhi varchar(20),NoiDungKetChuyen nvarchar(200)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table DM_LaiSuatThang Add TKThanhToan varchar(20),TKChiPhi varchar(20),LoaiTien varchar(20),NoiDungKetChuyen nvarchar(200)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
    End Sub
    Private Sub sp_rptKheUocChoVay(ByVal objDatabase As SQLDMO.Database)
        Try
            sTempFile = sTempPath & "sp_rptKheUocChoVay.sql"
            sOutPutFile = sTempPath & "sp_rptKheUocChoVay_report.txt"
            If System.IO.File.Exists(sTempFile) Then System.IO.File.Delete(sTempFile)
            Dim sw As System.IO.StreamWriter = System.IO.File.CreateText(sTempFile)
            ' The database name is bracketed with any ] doubled, so a name like a]b is written as
            ' [a]]b]. The go lines split the script into batches because CREATE PROCEDURE has to
            ' start its own batch.
            sw.WriteLine("use [" & Replace(objDatabase.Name, "]", "]]") & "]")
            sw.WriteLine("if exists(select * from sysobjects where name='sp_rptKheUocChoVay')")
            sw.WriteLine("drop proc sp_rptKheUocChoVay")
            sw.WriteLine("go")
            sw.WriteLine("CREATE PROCEDURE sp_rptKheUocChoVay")
            sw.WriteLine("AS ")
            ' For each contract, four correlated subqueries sum the PS_ChiTiet amounts tagged with
            ' its ID: lines crediting the contract's TaiKhoanVay count as borrowing and lines
            ' debiting it as repayment. A contract with no matching lines gets NULL, not 0.
            sw.WriteLine("Select A.*,(Select sum(PhatSinh) from PS_ChiTiet where KheUocID=A.ID and TKCoID=A.TaiKhoanVay) as VayPhatSinh,(Select sum(PhatSinhNT) from PS_ChiTiet where  KheUocID=A.ID and TKCoID=A.TaiKhoanVay) as VayPhatSinhNT,(Select sum(PhatSinh) from PS_ChiTiet where KheUocID=A.ID and TKNoID=A.TaiKhoanVay) as ThanhToanPhatSinh,(Select sum(PhatSinhNT) from PS_ChiTiet where KheUocID=A.ID and TKNoID=A.TaiKhoanVay) as ThanhToanPhatSinhNT from DM_KheUocChovay A ")
            sw.WriteLine("GO")
            sw.Flush()
            ' The writer is flushed and closed before the file is handed on, so the script is
            ' complete and no longer held open.
            sw.Close()
            Call ThucthiSQLFile(sTempFile, objDatabase.Name)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    Private Sub sp_rptKheUocChoVay_ChiTiet(ByVal objDatabase As SQLDMO.Database)
        Try
            sTempFile = sTempPath & "sp_rptKheUocChoVayChiTiet.sql"
            sOutPutFile = sTempPath & "sp_rptKheUocChoVayChiTiet_report.txt"
            If System.IO.File.Exists(sTempFile) Then System.IO.File.Delete(sTempFile)
            Dim sw As System.IO.StreamWriter = System.IO.File.CreateText(sTempFile)
            sw.WriteLine("use [" & Replace(objDatabase.Name, "]", "]]") & "]")
            sw.WriteLine("if exists(select * from sysobjects where name='sp_rptKheUocChoVayChiTiet')")
            sw.WriteLine("drop proc sp_rptKheUocChoVayChiTiet")
            sw.WriteLine("go")
            ' The procedure created is sp_rptKheUocChoVayChiTiet, without the underscore that the
            ' VB sub name has.
            sw.WriteLine("CREATE PROCEDURE sp_rptKheUocChoVayChiTiet")
            sw.WriteLine("AS ")
            ' Three arms are joined with UNION ALL. The first takes ledger lines, joins them to
            ' their PS_ChungTu header on SoPhieu and Thang, and then to the contract. The second
            ' adds one row per contract for DaVay, with debit '111' and credit TaiKhoanVay. The
            ' third adds one row for DaThanhToan with the accounts swapped. Every arm starts with
            ' all DM_KheUocChoVay columns in table order, so the six trailing columns stay aligned
            ' when the table gains columns.
            sw.WriteLine("Select A.*,B.NgayNhap,B.SoCT,B.PhatSinhNT,B.PhatSinh,B.TKNoID,B.TKCoID  from (Select X.*,Y.NgayNhap,Y.SoCT from PS_ChiTiet X inner join PS_ChungTu Y  on X.SoPhieu=Y.SoPhieu and X.Thang=Y.Thang) B inner join DM_KheUocChoVay A  on KheUocID=A.ID union all  Select *,NgayVay as NgayNhap,SoKheUoc as SoCT,DaVayNT as PhatSinhNT, DaVay as PhatSinh,'111' as TKNoID,TaiKhoanVay as TkCoID from DM_KheUocChovay  union all  Select *,NgayVay as NgayNhap,SoKheUoc as SoCT,DaThanhToanNT as PhatSinhNT, DaThanhToan as PhatSinh,TaiKhoanVay as TKNoID,'111' as TkCoID from DM_KheUocChovay")
            sw.WriteLine("GO")
            sw.Flush()
            sw.Close()
            Call ThucthiSQLFile(sTempFile, objDatabase.Name)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    Private Sub sp_rptKheUocChoVay_LaiSuat(ByVal objDatabase As SQLDMO.Database)
        Try
            sTempFile = sTempPath & "sp_rptKheUocChoVay_LaiSuat.sql"
            sOutPutFile = sTempPath & "sp_rptKheUocChoVay_LaiSuat_report.txt"
            If System.IO.File.Exists(sTempFile) Then System.IO.File.Delete(sTempFile)
            Dim sw As System.IO.StreamWriter = System.IO.File.CreateText(sTempFile)
            sw.WriteLine("use [" & Replace(objDatabase.Name, "]", "]]") & "]")
            sw.WriteLine("if exists(select * from sysobjects where name='sp_rptKheUocChoVay_LaiSuat')")
            sw.WriteLine("drop proc sp_rptKheUocChoVay_LaiSuat")
            sw.WriteLine("go")
            sw.WriteLine("CREATE PROCEDURE sp_rptKheUocChoVay_LaiSuat")
            sw.WriteLine("AS ")
            ' The inner join on KheUocID means a contract with no DM_LaiSuatThang rows does not
            ' appear, and a contract with n monthly rows appears n times.
            sw.WriteLine("Select A.*,B.DauThang,B.DauThangNT,B.SoTienTra,B.SotienTraNT,B.DuNo,B.DuNoNT, B.TuNgay,B.DenNgay,B.SoNgay,B.LaiSuatNgay,B.SotienLai,B.SotienLaiNT  from DM_KheUocChovay A inner join DM_LaiSuatThang B on A.ID=B.KheUocID")
            sw.WriteLine("GO")
            sw.Flush()
            sw.Close()
            Call ThucthiSQLFile(sTempFile, objDatabase.Name)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
End Module
