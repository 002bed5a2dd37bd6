Imports SQLDMO
Module ThietlapCacBaoCao
    ''' <summary>
    ''' Installs the report procedures into the database by calling one generator per procedure in a
    ''' fixed sequence. Each generator writes a script to a file under sTempPath, runs it with
    ''' ThucthiSQLFile and catches its own exceptions, so a failure in one shows a message box and
    ''' the sequence goes on with the next. All of them assign the shared sTempFile and sOutPutFile,
    ''' which hold the paths of the last generator called once this returns.
    ''' </summary>
    Public Sub ThietLap_BaoCao(ByVal objDatabase As Database)
        sp_rptTongHop(objDatabase)
        sp_rptBaocaoKho(objDatabase)
        sp_rptBaocaoTongHopTheoSoLuongChuan(objDatabase)
        sp_rptBaocaoKho_DVT2(objDatabase)

        sp_rptBaoCaoKho_ChiPhi(objDatabase)
        sp_rptInPhieu(objDatabase)
        sp_rptHoaDon(objDatabase)
        sp_rptNguoiDung(objDatabase)
        sp_rptVatTu(objDatabase)
        sp_rptDoiTuongCongNo(objDatabase)
        sp_ChungTuMoiNhat(objDatabase)
        sp_rptChamCong(objDatabase)
        sp_rptBangCanDoiPhatSinh(objDatabase)
        sp_rptBangCanDoiPhatSinh_Cap1(objDatabase)
        sp_rptBangCanDoiPhatSinh_VuViec(objDatabase)
        sp_rptBangCanDoiPhatSinh_VuViec_Cap1(objDatabase)
        sp_rptTongHopCongNoPhaiTra(objDatabase)
        sp_rptTongHopCongNoPhaiThu(objDatabase)
        sp_rptTongHopCongNoPhaiTra_TheoTaiKhoan(objDatabase)
        sp_rptTongHopCongNoPhaiThu_TheoTaiKhoan(objDatabase)
    End Sub
    ''' <summary>
    ''' Writes and runs a script that drops and recreates sp_rptTongHopCongNoPhaiThu. The procedure
    ''' returns one row per DoiTuongCongNoID with four figures, DauKy, NoTrongKy, CoTrongKy and
    ''' CuoiKy. Each figure is a correlated sum over BC_TongHop rows whose TKID is an account with
    ''' TKCongNo=1. The _TheoTaiKhoan and PhaiTra generators below follow the same shape. They
    ''' differ only in the account flag, the sign of the balances and whether rows are split by
    ''' TKID.
    ''' </summary>
    Private Sub sp_rptTongHopCongNoPhaiThu(ByVal objDatabase As Database)
        Try
            ' sTempFile is shared with every other generator and is overwritten by the next one,
            ' so it is valid only until this method returns.
            sTempFile = sTempPath & "sp_rptTongHopCongNoPhaiThu.sql"
            sOutPutFile = sTempPath & "sp_rptTongHopCongNoPhaiThu_report.txt"
            ' Clears a script left from an earlier run so the file holds only this procedure's
            ' text.
            If System.IO.File.Exists(sTempFile) = True Then System.IO.File.Delete(sTempFile)
            Dim f As System.IO.StreamWriter = System.IO.File.CreateText(sTempFile)
            ' Doubling each closing bracket keeps the name valid inside the bracketed identifier:
            ' a database named Kho]A is written as use [Kho]]A].
            f.WriteLine("use [" & Replace(objDatabase.Name, "]", "]]") & "]")
            ' Dropping first lets the generator be rerun on a database that already has the
            ' procedure; without it the create below would fail because the object already exists.
            f.WriteLine("if exists(select * from sysobjects where name='sp_rptTongHopCongNoPhaiThu')")
            f.WriteLine("drop proc sp_rptTongHopCongNoPhaiThu")
            ' SQL Server requires CREATE PROCEDURE to be the first statement in its batch, so this
            ' separator closes the batch holding the use and the drop.
            f.WriteLine("go")
            ' @DieuKien is condition text from the caller that is pasted into the dynamic query
            ' several times; @TuNgay and @DenNgay bound the date range, both ends included.
            f.WriteLine("create      PROCEDURE [dbo].[sp_rptTongHopCongNoPhaiThu] @DieuKien nvarchar(500),@TuNgay  smalldatetime, @DenNgay  smalldatetime  ")
            f.WriteLine("AS ")
            f.WriteLine("declare @Sql nvarchar(4000) ")
            f.WriteLine("declare @ChuoiTuNgay varchar(30) ")
            ' The dates become text because they are concatenated as quoted literals into @Sql;
            ' the server converts them back when comparing them with ngaynhap and when taking
            ' Month of DenNgay.
            f.WriteLine("set @ChuoiTuNgay =cast(@TuNgay as varchar(30))")
            f.WriteLine("declare @ChuoiDenNgay varchar(30) ")
            f.WriteLine("set @ChuoiDenNgay =cast(@DenNgay as varchar(30))")
            ' Every place @DieuKien is pasted is followed by text starting with and, so a caller's
            ' condition must begin with where. An empty one is replaced by a where clause keeping
            ' rows whose TKID length is not zero, which gives those and-terms a valid clause to
            ' extend.
            f.WriteLine("if @DieuKien='' set @DieuKien='where len(TKID)<>0'")
            ' Each output row carries the DenNgay text as Ngaynhap and its month as Thang. The
            ' inner select groups BC_TongHop rows, aliased A, by DoiTuongCongNoID, its name and
            ' its LoaiDoiTuongCongNoID and TenLoaiDoiTuongCongNo. It computes each figure with a
            ' subquery over the same table aliased B.
            f.WriteLine("set @Sql='Select *,'''+@ChuoiDenNgay+''' as Ngaynhap,Month('''+@ChuoiDenNgay+''') as Thang from (select A.DoiTuongCongNoID, A.TenDoiTuongCongNo,A.LoaiDoiTuongCongNoID,")
            ' DauKy flips the sign of sum(PhatSinh*NoCo) over rows before TuNgay. With 100 on
            ' NoCo=-1 rows and 30 on NoCo=1 rows, the sum is -100+30 = -70, so DauKy is 70.
            ' Unqualified columns in @DieuKien resolve to B inside this subquery, so the caller's
            ' filter also limits the summed rows.
            f.WriteLine("(Select -sum(PhatSinh*NoCo) from BC_tonghop B '+@DieuKien+' and  B.DoiTuongCongNoID=A.DoiTuongCongNoID  and")
            f.WriteLine("ngaynhap< '''+@ChuoiTuNgay+'''  and TKID in (select SoHieu from DM_TaiKhoan where TKCongNo=1)) DauKy,")
            ' NoTrongKy sums PhatSinh without sign over NoCo=-1 rows from TuNgay through DenNgay;
            ' with no such rows the subquery yields null, not 0.
            f.WriteLine("(Select sum(PhatSinh) from BC_tonghop B '+@DieuKien+' and  B.DoiTuongCongNoID=A.DoiTuongCongNoID  and")
            f.WriteLine("ngaynhap>= '''+@ChuoiTuNgay+''' and Ngaynhap<='''+@ChuoiDenNgay+'''  and TKID in (select SoHieu from DM_TaiKhoan where TKCongNo=1)")
            f.WriteLine("and NoCo=-1) NoTrongKy ,")
            ' CoTrongKy is the same unsigned sum over NoCo=1 rows in the range.
            f.WriteLine("(Select sum(PhatSinh) from BC_tonghop B '+@DieuKien+' and  B.DoiTuongCongNoID=A.DoiTuongCongNoID  and")
            f.WriteLine("ngaynhap>= '''+@ChuoiTuNgay+''' and Ngaynhap<='''+@ChuoiDenNgay+'''  and TKID in (select SoHieu from DM_TaiKhoan where TKCongNo=1)")
            f.WriteLine("and NoCo=1)  CoTrongKy,")
            ' CuoiKy applies the DauKy sign rule to every row up to and including DenNgay. When
            ' NoCo is only -1 or 1, TuNgay is not after DenNgay and all figures are non-null, it
            ' equals DauKy + NoTrongKy - CoTrongKy: from DauKy 70 with 20 in NoTrongKy and 0 in
            ' CoTrongKy, CuoiKy is 90.
            f.WriteLine("(Select -sum(PhatSinh*NoCo) from BC_tonghop B '+@DieuKien+' and  B.DoiTuongCongNoID=A.DoiTuongCongNoID  and")
            f.WriteLine("ngaynhap<= '''+@ChuoiDenNgay+'''  and TKID in (select SoHieu from DM_TaiKhoan where TKCongNo=1)) CuoiKy ")
            ' The grouped rows are filtered only by @DieuKien, not by the TKCongNo flag. A
            ' DoiTuongCongNoID whose rows lie only on other accounts therefore still forms a
            ' group, with null in all four figures.
            f.WriteLine("from BC_TongHop A ' + @DieuKien +' group by A.LoaiDoiTuongCongNoID,A.TenLoaiDoiTuongCongNo,A.DoiTuongCongNoID,A.TenDoiTuongCongNo) A")
            ' Drops groups whose four figures are each 0 or null, which removes those groups as
            ' well as ones with no movement at all.
            f.WriteLine("where not ((Dauky=0 or DauKy is null) and (NoTrongKy=0 or NoTrongKy is null) and (CoTrongKy=0 or CoTrongKy is null)")
            f.WriteLine("and (CuoiKy=0 or CuoiKy is null))'")
            ' exec runs @Sql in its own scope. The fixed text plus five pasted copies of @DieuKien
            ' has to fit in the 4000 characters declared for @Sql, or the statement is cut off
            ' before it runs.
            f.WriteLine("exec(@Sql)")
            f.WriteLine("GO")
            ' The writer is flushed and closed before the call so the complete script is on disk
            ' when ThucthiSQLFile reads it.
            f.Flush()
            f.Close()
            ' Runs the script against the same database named in its use line.
            ThucthiSQLFile(sTempFile, objDatabase.Name)
        Catch ex As Exception
            ' Any error from writing the file or running the script ends up here. It is shown to
            ' the user and not rethrown, so ThietLap_BaoCao continues with the next generator.
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Same report as sp_rptTongHopCongNoPhaiThu, but with one row per TKID and DoiTuongCongNoID
    ''' pair, each figure restricted to that row's own account.
    ''' </summary>
    Private Sub sp_rptTongHopCongNoPhaiThu_TheoTaiKhoan(ByVal objDatabase As Database)
        Try
            sTempFile = sTempPath & "sp_rptTongHopCongNoPhaiThu_TheoTaiKhoan.sql"
            sOutPutFile = sTempPath & "sp_rptTongHopCongNoPhaiThu_TheoTaiKhoan_report.txt"
            If System.IO.File.Exists(sTempFile) = True Then System.IO.File.Delete(sTempFile)
            Dim f As System.IO.StreamWriter = System.IO.File.CreateText(sTempFile)
            f.WriteLine("use [" & Replace(objDatabase.Name, "]", "]]") & "]")
            f.WriteLine("if exists(select * from sysobjects where name='sp_rptTongHopCongNoPhaiThu_TheoTaiKhoan')")
            f.WriteLine("drop proc sp_rptTongHopCongNoPhaiThu_TheoTaiKhoan")
            f.WriteLine("go")
            f.WriteLine("create      PROCEDURE [dbo].[sp_rptTongHopCongNoPhaiThu_TheoTaiKhoan] @DieuKien nvarchar(500),@TuNgay  smalldatetime, @DenNgay  smalldatetime  ")
            f.WriteLine("AS ")
            f.WriteLine("declare @Sql nvarchar(4000) ")
            f.WriteLine("declare @ChuoiTuNgay varchar(30) ")
            f.WriteLine("set @ChuoiTuNgay =cast(@TuNgay as varchar(30))")
            f.WriteLine("declare @ChuoiDenNgay varchar(30) ")
            f.WriteLine("set @ChuoiDenNgay =cast(@DenNgay as varchar(30))")
            f.WriteLine("if @DieuKien='' set @DieuKien='where len(TKID)<>0'")
            ' TKID and TenTK are added to the select and the grouping, which splits a
            ' DoiTuongCongNoID across accounts: with rows on two TKCongNo=1 accounts it yields two
            ' rows.
            f.WriteLine("set @Sql='Select *,'''+@ChuoiDenNgay+''' as Ngaynhap,Month('''+@ChuoiDenNgay+''') as Thang from (select A.TKID,A.TenTK,A.DoiTuongCongNoID, A.TenDoiTuongCongNo,A.LoaiDoiTuongCongNoID,")
            f.WriteLine("(Select -sum(PhatSinh*NoCo) from BC_tonghop B '+@DieuKien+' and  B.DoiTuongCongNoID=A.DoiTuongCongNoID  and")
            ' B.TKID=A.TKID keeps each sum to the account of its group, on top of the TKCongNo=1
            ' restriction.
            f.WriteLine("ngaynhap< '''+@ChuoiTuNgay+''' and B.TKID=A.TKID and TKID in (select SoHieu from DM_TaiKhoan where TKCongNo=1)) DauKy,")
            f.WriteLine("(Select sum(PhatSinh) from BC_tonghop B '+@DieuKien+' and  B.DoiTuongCongNoID=A.DoiTuongCongNoID  and")
            f.WriteLine("ngaynhap>= '''+@ChuoiTuNgay+''' and Ngaynhap<='''+@ChuoiDenNgay+''' and B.TKID=A.TKID and TKID in (select SoHieu from DM_TaiKhoan where TKCongNo=1)")
            f.WriteLine("and NoCo=-1) NoTrongKy ,")
            f.WriteLine("(Select sum(PhatSinh) from BC_tonghop B '+@DieuKien+' and  B.DoiTuongCongNoID=A.DoiTuongCongNoID  and")
            f.WriteLine("ngaynhap>= '''+@ChuoiTuNgay+''' and Ngaynhap<='''+@ChuoiDenNgay+''' and B.TKID=A.TKID and TKID in (select SoHieu from DM_TaiKhoan where TKCongNo=1)")
            f.WriteLine("and NoCo=1)  CoTrongKy,")
            f.WriteLine("(Select -sum(PhatSinh*NoCo) from BC_tonghop B '+@DieuKien+' and  B.DoiTuongCongNoID=A.DoiTuongCongNoID  and")
            f.WriteLine("ngaynhap<= '''+@ChuoiDenNgay+''' and B.TKID=A.TKID and TKID in (select SoHieu from DM_TaiKhoan where TKCongNo=1)) CuoiKy ")
            ' Unlike the version without accounts, the grouped rows here are themselves restricted
            ' to TKCongNo=1 accounts, so no group is formed for any other account before the zero
            ' filter runs.
            f.WriteLine("from BC_TongHop A '+@DieuKien+' and A.TKID in (select SoHieu from DM_TaiKhoan where TKCongNo=1) group by A.TKID,A.TenTK,A.LoaiDoiTuongCongNoID,A.TenLoaiDoiTuongCongNo,A.DoiTuongCongNoID,A.TenDoiTuongCongNo) A")
            f.WriteLine("where not ((Dauky=0 or DauKy is null) and (NoTrongKy=0 or NoTrongKy is null) and (CoTrongKy=0 or CoTrongKy is null)")
            f.WriteLine("and (CuoiKy=0 or CuoiKy is null))'")
            f.WriteLine("exec(@Sql)")
            f.WriteLine("GO")
            f.Flush()
            f.Close()
            ThucthiSQLFile(sTempFile, objDatabase.Name)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Writes and runs the script for sp_rptTongHopCongNoPhaiTra. It is the same
    ''' per-DoiTuongCongNoID report as sp_rptTongHopCongNoPhaiThu, but over accounts with
    ''' TKCongNo_PhaiTra=1 and with the opposite sign on DauKy and CuoiKy.
    ''' </summary>
    Private Sub sp_rptTongHopCongNoPhaiTra(ByVal objDatabase As Database)
        Try
            sTempFile = sTempPath & "sp_rptTongHopCongNoPhaiTra.sql"
            sOutPutFile = sTempPath & "sp_rptTongHopCongNoPhaiTra_report.txt"
            If System.IO.File.Exists(sTempFile) = True Then System.IO.File.Delete(sTempFile)
            Dim f As System.IO.StreamWriter = System.IO.File.CreateText(sTempFile)
            f.WriteLine("use [" & Replace(objDatabase.Name, "]", "]]") & "]")
            f.WriteLine("if exists(select * from sysobjects where name='sp_rptTongHopCongNoPhaiTra')")
            f.WriteLine("drop proc sp_rptTongHopCongNoPhaiTra")
            f.WriteLine("go")
            f.WriteLine("create      PROCEDURE [dbo].[sp_rptTongHopCongNoPhaiTra] @DieuKien nvarchar(500),@TuNgay  smalldatetime, @DenNgay  smalldatetime  ")
            f.WriteLine("AS ")
            f.WriteLine("declare @Sql nvarchar(4000) ")
            f.WriteLine("declare @ChuoiTuNgay varchar(30) ")
            f.WriteLine("set @ChuoiTuNgay =cast(@TuNgay as varchar(30))")
            f.WriteLine("declare @ChuoiDenNgay varchar(30) ")
            f.WriteLine("set @ChuoiDenNgay =cast(@DenNgay as varchar(30))")
            f.WriteLine("if @DieuKien='' set @DieuKien='where len(TKID)<>0'")
            f.WriteLine("set @Sql='Select *,'''+@ChuoiDenNgay+''' as Ngaynhap,Month('''+@ChuoiDenNgay+''') as Thang from (select A.DoiTuongCongNoID, A.TenDoiTuongCongNo,A.LoaiDoiTuongCongNoID,")
            ' No minus sign here. 100 on NoCo=-1 rows and 30 on NoCo=1 rows give DauKy -70, while
            ' 30 and 100 give 70, so DauKy is positive when the NoCo=1 side is larger.
            f.WriteLine("(Select sum(PhatSinh*NoCo) from BC_tonghop B '+@DieuKien+' and  B.DoiTuongCongNoID=A.DoiTuongCongNoID  and")
            f.WriteLine("ngaynhap< '''+@ChuoiTuNgay+'''  and TKID in (select SoHieu from DM_TaiKhoan where TKCongNo_PhaiTra=1)) DauKy,")
            f.WriteLine("(Select sum(PhatSinh) from BC_tonghop B '+@DieuKien+' and  B.DoiTuongCongNoID=A.DoiTuongCongNoID  and")
            f.WriteLine("ngaynhap>= '''+@ChuoiTuNgay+''' and Ngaynhap<='''+@ChuoiDenNgay+'''  and TKID in (select SoHieu from DM_TaiKhoan where TKCongNo_PhaiTra=1)")
            f.WriteLine("and NoCo=-1) NoTrongKy ,")
            f.WriteLine("(Select sum(PhatSinh) from BC_tonghop B '+@DieuKien+' and  B.DoiTuongCongNoID=A.DoiTuongCongNoID  and")
            f.WriteLine("ngaynhap>= '''+@ChuoiTuNgay+''' and Ngaynhap<='''+@ChuoiDenNgay+'''  and TKID in (select SoHieu from DM_TaiKhoan where TKCongNo_PhaiTra=1)")
            f.WriteLine("and NoCo=1)  CoTrongKy,")
            ' Under the same conditions as the other version, CuoiKy equals DauKy - NoTrongKy +
            ' CoTrongKy: from DauKy 70 with CoTrongKy 20 and NoTrongKy 0, CuoiKy is 90.
            f.WriteLine("(Select sum(PhatSinh*NoCo) from BC_tonghop B '+@DieuKien+' and  B.DoiTuongCongNoID=A.DoiTuongCongNoID  and")
            f.WriteLine("ngaynhap<= '''+@ChuoiDenNgay+'''  and TKID in (select SoHieu from DM_TaiKhoan where TKCongNo_PhaiTra=1)) CuoiKy ")
            ' Grouping again uses only @DieuKien; groups with no TKCongNo_PhaiTra=1 rows end with
            ' null figures and are removed by the zero filter that follows.
            f.WriteLine("from BC_TongHop A '+@DieuKien+' group by A.LoaiDoiTuongCongNoID,A.TenLoaiDoiTuongCongNo,A.DoiTuongCongNoID,A.TenDoiTuongCongNo) A")
            f.WriteLine("where not ((Dauky=0 or DauKy is null) and (NoTrongKy=0 or NoTrongKy is null) and (CoTrongKy=0 or CoTrongKy is null)")
            f.WriteLine("and (CuoiKy=0 or CuoiKy is null))'")
            f.WriteLine("exec(@Sql)")
            f.WriteLine("GO")
            f.Flush()
            f.Close()
            ThucthiSQLFile(sTempFile, objDatabase.Name)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Per-account variant of sp_rptTongHopCongNoPhaiTra: one row per TKID and DoiTuongCongNoID,
    ''' with that procedure's sign rule.
    ''' </summary>
    Private Sub sp_rptTongHopCongNoPhaiTra_TheoTaiKhoan(ByVal objDatabase As Database)
        Try
            sTempFile = sTempPath & "sp_rptTongHopCongNoPhaiTra_TheoTaiKhoan.sql"
            sOutPutFile = sTempPath & "sp_rptTongHopCongNoPhaiTra_TheoTaiKhoan_report.txt"
            If System.IO.File.Exists(sTempFile) = True Then System.IO.File.Delete(sTempFile)
            Dim f As System.IO.StreamWriter = System.IO.File.CreateText(sTempFile)
            f.WriteLine("use [" & Replace(objDatabase.Name, "]", "]]") & "]")
            f.WriteLine("if exists(select * from sysobjects where name='sp_rptTongHopCongNoPhaiTra_TheoTaiKhoan')")
            f.WriteLine("drop proc sp_rptTongHopCongNoPhaiTra_TheoTaiKhoan")
            f.WriteLine("go")
            f.WriteLine("create      PROCEDURE [dbo].[sp_rptTongHopCongNoPhaiTra_TheoTaiKhoan] @DieuKien nvarchar(500),@TuNgay  smalldatetime, @DenNgay  smalldatetime  ")
            f.WriteLine("AS ")
            f.WriteLine("declare @Sql nvarchar(4000) ")
            f.WriteLine("declare @ChuoiTuNgay varchar(30) ")
            f.WriteLine("set @ChuoiTuNgay =cast(@TuNgay as varchar(30))")
            f.WriteLine("declare @ChuoiDenNgay varchar(30) ")
            f.WriteLine("set @ChuoiDenNgay =cast(@DenNgay as varchar(30))")
            f.WriteLine("if @DieuKien='' set @DieuKien='where len(TKID)<>0'")
            f.WriteLine("set @Sql='Select *,'''+@ChuoiDenNgay+''' as Ngaynhap,Month('''+@ChuoiDenNgay+''') as Thang from (select A.TKID,A.TenTK,A.DoiTuongCongNoID, A.TenDoiTuongCongNo,A.LoaiDoiTuongCongNoID,")
            f.WriteLine("(Select sum(PhatSinh*NoCo) from BC_tonghop B '+@DieuKien+' and  B.DoiTuongCongNoID=A.DoiTuongCongNoID  and")
            ' Each figure is limited to the group's own TKID as well as to TKCongNo_PhaiTra=1
            ' accounts.
            f.WriteLine("ngaynhap< '''+@ChuoiTuNgay+''' and B.TKID=A.TKID and TKID in (select SoHieu from DM_TaiKhoan where TKCongNo_PhaiTra=1)) DauKy,")
            f.WriteLine("(Select sum(PhatSinh) from BC_tonghop B '+@DieuKien+' and  B.DoiTuongCongNoID=A.DoiTuongCongNoID  and")
            f.WriteLine("ngaynhap>= '''+@ChuoiTuNgay+''' and Ngaynhap<='''+@ChuoiDenNgay+''' and B.TKID=A.TKID and TKID in (select SoHieu from DM_TaiKhoan where TKCongNo_PhaiTra=1)")
            f.WriteLine("and NoCo=-1) NoTrongKy ,")
            f.WriteLine("(Select sum(PhatSinh) from BC_tonghop B '+@DieuKien+' and  B.DoiTuongCongNoID=A.DoiTuongCongNoID  and")
            f.WriteLine("ngaynhap>= '''+@ChuoiTuNgay+''' and Ngaynhap<='''+@ChuoiDenNgay+''' and B.TKID=A.TKID and TKID in (select SoHieu from DM_TaiKhoan where TKCongNo_PhaiTra=1)")
            f.WriteLine("and NoCo=1)  CoTrongKy,")
            f.WriteLine("(Select sum(PhatSinh*NoCo) from BC_tonghop B '+@DieuKien+' and  B.DoiTuongCongNoID=A.DoiTuongCongNoID  and")
            f.WriteLine("ngaynhap<= '''+@ChuoiDenNgay+''' and B.TKID=A.TKID and TKID in (select SoHieu from DM_TaiKhoan where TKCongNo_PhaiTra=1)) CuoiKy ")
            ' The grouped rows are limited to TKCongNo_PhaiTra=1 accounts, so only those accounts
            ' can appear in the output.
            f.WriteLine("from BC_TongHop A '+@DieuKien+' and A.TKID in (select SoHieu from DM_TaiKhoan where TKCongNo_PhaiTra=1) group by A.TKID,A.TenTK,A.LoaiDoiTuongCongNoID,A.TenLoaiDoiTuongCongNo,A.DoiTuongCongNoID,A.TenDoiTuongCongNo) A")
            f.WriteLine("where not ((Dauky=0 or DauKy is null) and (NoTrongKy=0 or NoTrongKy is null) and (CoTrongKy=0 or CoTrongKy is null)")
            f.WriteLine("and (CuoiKy=0 or CuoiKy is null))'")
            f.WriteLine("exec(@Sql)")
            f.WriteLine("GO")
            f.Flush()
            f.Close()
            ThucthiSQLFile(sTempFile, objDatabase.Name)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Writes and runs the script for sp_rptTongHop. It returns BC_TongHop rows together with
    ''' TenTaiKhoan and TenEng from DM_TaiKhoan for the accounts in TKGoc, TKCap2 and TKCap3.
    ''' </summary>
    Private Sub sp_rptTongHop(ByVal objDatabase As Database)
        Try
            sTempFile = sTempPath & "sp_rptTongHop.sql"
            sOutPutFile = sTempPath & "sp_rptTongHop_report.txt"
            If System.IO.File.Exists(sTempFile) = True Then System.IO.File.Delete(sTempFile)
            Dim f As System.IO.StreamWriter = System.IO.File.CreateText(sTempFile)
            f.WriteLine("use [" & Replace(objDatabase.Name, "]", "]]") & "]")
            f.WriteLine("if exists(select * from sysobjects where name='sp_rptTongHop')")
            f.WriteLine("drop proc sp_rptTongHop")
            f.WriteLine("go")
            ' This procedure takes no date range and sets no default for @DieuKien. The text is
            ' appended as the whole tail of the query, so an empty value returns every row, and a
            ' non-empty one has to be a clause valid after the joins, such as a where clause.
            f.WriteLine("CREATE PROCEDURE sp_rptTongHop @DieuKien nvarchar(500)")
            f.WriteLine("AS ")
            ' The assembled text, fixed part plus @DieuKien, is limited to 800 characters;
            ' anything past that is cut off before exec.
            f.WriteLine("declare @Sql nvarchar(800)")
            ' Left joins keep BC_TongHop rows whose account codes have no DM_TaiKhoan row; those
            ' rows get null names.
            f.WriteLine("set @Sql='Select A.*,B.TenTaiKhoan,B.TenEng,B2.TenTaiKhoan as TenTKCap2,B2.TenEng as TenTKCap2Eng,B3.TenTaiKhoan as TenTKCap3,B3.TenEng as TenTKCap3Eng from BC_TongHop A left join DM_TaiKhoan B on A.TKGoc=B.SoHieu  left join DM_TaiKhoan B2 on A.TKCap2=B2.SoHieu  left join DM_TaiKhoan B3 on A.TKCap3=B3.Sohieu ' + @DieuKien")
            f.WriteLine("exec(@Sql)")
            f.WriteLine("GO")
            f.Flush()
            f.Close()
            ThucthiSQLFile(sTempFile, objDatabase.Name)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Writes and runs the script for sp_rptBaocaoKho. It returns BC_TongHop rows that have a
    ''' VatTuID, lie on accounts with TKKho=1 and have TheoDoiChiPhi=0. Each row's quantity and
    ''' price are converted through the DM_VatTu_DVT row for its VatTuID and DVT.
    ''' </summary>
    Private Sub sp_rptBaocaoKho(ByVal objDatabase As Database)
        Try
            sTempFile = sTempPath & "sp_rptBaocaoKho.sql"
            sOutPutFile = sTempPath & "sp_rptBaocaoKho_report.txt"
            If System.IO.File.Exists(sTempFile) = True Then System.IO.File.Delete(sTempFile)
            Dim f As System.IO.StreamWriter = System.IO.File.CreateText(sTempFile)
            f.WriteLine("use [" & Replace(objDatabase.Name, "]", "]]") & "]")
            f.WriteLine("if exists(select * from sysobjects where name='sp_rptBaocaoKho')")
            f.WriteLine("drop proc sp_rptBaocaoKho")
            f.WriteLine("go")
            f.WriteLine("CREATE PROCEDURE sp_rptBaocaoKho @DieuKien nvarchar(500)")
            f.WriteLine("AS ")
            f.WriteLine("declare @Sql nvarchar(4000)")

            f.WriteLine("if @DieuKien='' set @DieuKien='where len(TKID)<>0'")
            ' TyLeLonHon picks the direction of the conversion: with SoLuong 5 and TyLe 12, a
            ' value of 1 gives SoLuongChuan 60 and 0 gives 5/12. Any other value, null included,
            ' passes SoLuong through unchanged, and DonGiaChuan follows the same rule for DonGia.
            f.WriteLine("set @Sql='Select B.*,C.TyLe,SoLuongChuan=Case when TyLeLonHon=1 ")
            f.WriteLine("then SoLuong*TyLe when TyLeLonhon=0 then SoLuong/TyLe else SoLuong end, ")
            f.WriteLine("DonGiaChuan =Case when TyLeLonHon=1 then Dongia*TyLe when ")
            f.WriteLine("TyLeLonhon=0 then DonGia/TyLe else DonGia end")
            ' The fixed filter is applied first in the innermost select and @DieuKien is applied
            ' to its result, so the caller's condition can only narrow these rows, never bring
            ' back others.
            f.WriteLine("from (Select * from (Select * from BC_TongHop  where VatTuID is not null")
            f.WriteLine("and TKID in (Select Sohieu from DM_TaiKhoan where TKKho=1) and TheoDoiChiPhi=0) A '+ @DieuKien + ') B")
            ' A left join, so rows whose VatTuID and DVT pair has no DM_VatTu_DVT entry stay in
            ' the output with null TyLe.
            f.WriteLine("left join DM_VatTu_DVT C on B.DVT=C.DVT and B.VattuID=C.VatTuID'")
            f.WriteLine("exec(@Sql)")
            f.WriteLine("GO")
            f.Flush()
            f.Close()
            ThucthiSQLFile(sTempFile, objDatabase.Name)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Same conversion as sp_rptBaocaoKho, but over every BC_TongHop row with a VatTuID, with no
    ''' account or TheoDoiChiPhi filter.
    ''' </summary>
    Private Sub sp_rptBaocaoTongHopTheoSoLuongChuan(ByVal objDatabase As Database)
        Try
            sTempFile = sTempPath & "sp_rptBaocaoTongHopTheoSoLuongChuan.sql"
            sOutPutFile = sTempPath & "sp_rptBaocaoTongHopTheoSoLuongChuan_report.txt"
            If System.IO.File.Exists(sTempFile) = True Then System.IO.File.Delete(sTempFile)
            Dim f As System.IO.StreamWriter = System.IO.File.CreateText(sTempFile)
            f.WriteLine("use [" & Replace(objDatabase.Name, "]", "]]") & "]")
            f.WriteLine("if exists(select * from sysobjects where name='sp_rptBaocaoTongHopTheoSoLuongChuan')")
            f.WriteLine("drop proc sp_rptBaocaoTongHopTheoSoLuongChuan")
            f.WriteLine("go")
            f.WriteLine("CREATE PROCEDURE sp_rptBaocaoTongHopTheoSoLuongChuan @DieuKien nvarchar(500)")
            f.WriteLine("AS ")
            f.WriteLine("declare @Sql nvarchar(4000)")
            f.WriteLine("if @DieuKien='' set @DieuKien='where len(TKID)<>0'")
            f.WriteLine("set @Sql='Select B.*,C.TyLe,SoLuongChuan=Case when TyLeLonHon=1 ")
            f.WriteLine("then SoLuong*TyLe when TyLeLonhon=0 then SoLuong/TyLe else SoLuong end, ")
            f.WriteLine("DonGiaChuan =Case when TyLeLonHon=1 then Dongia*TyLe when ")
            f.WriteLine("TyLeLonhon=0 then DonGia/TyLe else DonGia end")
            ' The only fixed filter is VatTuID is not null; @DieuKien does any further narrowing.
            f.WriteLine("from (Select * from (Select * from BC_TongHop  where VatTuID is not null) A '+ @DieuKien + ') B")
            f.WriteLine("left join DM_VatTu_DVT C on B.DVT=C.DVT and B.VattuID=C.VatTuID'")

            f.WriteLine("exec(@Sql)")
            f.WriteLine("GO")
            f.Flush()
            f.Close()
            ThucthiSQLFile(sTempFile, objDatabase.Name)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Same conversion as sp_rptBaocaoKho, over rows with TheoDoiChiPhi=1.
    ''' </summary>
    Private Sub sp_rptBaoCaoKho_ChiPhi(ByVal objDatabase As Database)
        Try
            sTempFile = sTempPath & "sp_rptBaoCaoKho_ChiPhi.sql"
            sOutPutFile = sTempPath & "sp_rptBaoCaoKho_ChiPhi_report.txt"
            If System.IO.File.Exists(sTempFile) = True Then System.IO.File.Delete(sTempFile)
            Dim f As System.IO.StreamWriter = System.IO.File.CreateText(sTempFile)
            f.WriteLine("use [" & Replace(objDatabase.Name, "]", "]]") & "]")
            f.WriteLine("if exists(select * from sysobjects where name='sp_rptBaoCaoKho_ChiPhi')")
            f.WriteLine("drop proc sp_rptBaoCaoKho_ChiPhi")
            f.WriteLine("go")
            f.WriteLine("CREATE PROCEDURE sp_rptBaoCaoKho_ChiPhi @DieuKien nvarchar(500)")
            f.WriteLine("AS ")
            f.WriteLine("declare @Sql nvarchar(4000)")
            f.WriteLine("if @DieuKien='' set @DieuKien='where len(TKID)<>0'")
            ' C.TyLe is not added as its own column here, although the conversion still reads
            ' TyLe.
            f.WriteLine("set @Sql='Select B.*,SoLuongChuan=Case when TyLeLonHon=1 ")
            f.WriteLine("then SoLuong*TyLe when TyLeLonhon=0 then SoLuong/TyLe else SoLuong end, ")
            f.WriteLine("DonGiaChuan =Case when TyLeLonHon=1 then Dongia*TyLe when ")
            f.WriteLine("TyLeLonhon=0 then DonGia/TyLe else DonGia end")
            f.WriteLine("from (Select * from (Select * from BC_TongHop  where VatTuID is not null")
            ' Only rows with TheoDoiChiPhi=1, NoCo=-1 and a positive SoLuong are kept, so NoCo=1
            ' rows and zero or negative quantities never reach the caller's condition.
            f.WriteLine("and TheoDoiChiPhi=1 and NoCo=-1 and SoLuong>0) A '+ @DieuKien + ') B")
            f.WriteLine("left join DM_VatTu_DVT C on B.DVT=C.DVT and B.VattuID=C.VatTuID'")
            f.WriteLine("exec(@Sql)")
            f.WriteLine("GO")
            f.Flush()
            f.Close()
            ThucthiSQLFile(sTempFile, objDatabase.Name)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Returns the rows of the sp_rptBaocaoKho query with three more columns taken from a
    ''' DM_VatTu_DVT row of the same VatTuID.
    ''' </summary>
    Private Sub sp_rptBaocaoKho_DVT2(ByVal objDatabase As Database)
        Try
            sTempFile = sTempPath & "sp_rptBaocaoKho_DVT2.sql"
            sOutPutFile = sTempPath & "sp_rptBaocaoKho_DVT2_report.txt"
            If System.IO.File.Exists(sTempFile) = True Then System.IO.File.Delete(sTempFile)
            Dim f As System.IO.StreamWriter = System.IO.File.CreateText(sTempFile)
            f.WriteLine("use [" & Replace(objDatabase.Name, "]", "]]") & "]")
            f.WriteLine("if exists(select * from sysobjects where name='sp_rptBaocaoKho_DVT2')")
            f.WriteLine("drop proc sp_rptBaocaoKho_DVT2")
            f.WriteLine("go")
            f.WriteLine("CREATE PROCEDURE sp_rptBaocaoKho_DVT2 @DieuKien nvarchar(500)")
            f.WriteLine("AS ")
            f.WriteLine("declare @Sql nvarchar(4000)")

            f.WriteLine("if @DieuKien='' set @DieuKien='where len(TKID)<>0'")
            ' DVT2, TyLe2 and TyLeLonHon2 come from three separate Top 1 subqueries keyed only on
            ' VatTuID, not on DVT; an item with no DM_VatTu_DVT rows gets null in all three.
            f.WriteLine("set @Sql='Select A.*,(Select Top 1 DVT from DM_VatTu_DVT B where B.VatTuID=A.VatTuID) DVT2, (Select Top 1 TyLe from DM_VatTu_DVT B where B.VatTuID=A.VatTuID) TyLe2, (Select Top 1 TyLeLonHon from DM_VatTu_DVT B where B.VatTuID=A.VatTuID) TyLeLonHon2  from (Select B.*,C.TyLe,SoLuongChuan=Case when TyLeLonHon=1 ")
            f.WriteLine("then SoLuong*TyLe when TyLeLonhon=0 then SoLuong/TyLe else SoLuong end, ")
            f.WriteLine("DonGiaChuan =Case when TyLeLonHon=1 then Dongia*TyLe when ")
            f.WriteLine("TyLeLonhon=0 then DonGia/TyLe else DonGia end")
            f.WriteLine("from (Select * from (Select * from BC_TongHop  where VatTuID is not null")
            f.WriteLine("and TKID in (Select Sohieu from DM_TaiKhoan where TKKho=1) and TheoDoiChiPhi=0) A '+ @DieuKien + ') B")
            ' The derived table wrapped here is the same query as in sp_rptBaocaoKho, so a change
            ' to a filter or conversion there has to be repeated here.
            f.WriteLine("left join DM_VatTu_DVT C on B.DVT=C.DVT and B.VattuID=C.VatTuID) A '")

            f.WriteLine("exec(@Sql)")
            f.WriteLine("GO")
            f.Flush()
            f.Close()
            ThucthiSQLFile(sTempFile, objDatabase.Name)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Writes and runs the script for sp_rptInPhieu. It returns the detail lines of one PS_ChungTu
    ''' row with its DoiTuongCongNo, item, item type, warehouse and DM_bo columns.
    ''' </summary>
    Private Sub sp_rptInPhieu(ByVal objDatabase As Database)
        Try
            sTempFile = sTempPath & "sp_rptInPhieu.sql"
            sOutPutFile = sTempPath & "sp_rptInPhieu_report.txt"
            If System.IO.File.Exists(sTempFile) = True Then System.IO.File.Delete(sTempFile)
            Dim f As System.IO.StreamWriter = System.IO.File.CreateText(sTempFile)
            f.WriteLine("use [" & Replace(objDatabase.Name, "]", "]]") & "]")
            ' This check also requires type P, so only a stored procedure with that name is
            ' dropped.
            f.WriteLine("IF EXISTS (SELECT name FROM sysobjects " & _
                         " WHERE name = N'sp_rptInPhieu' AND type = 'P')")
            f.WriteLine("DROP PROCEDURE sp_rptInPhieu")
            f.WriteLine("GO")
            ' @Sophieu and @Thang together select the PS_ChungTu row. Lines are kept when NoiBo is
            ' 0, null or not among the ChiInDuLieuThue values of Sys_ThongTinKhachhang: if that
            ' table holds 1, lines with NoiBo=1 are left out and NoiBo=2 stays.
            f.WriteLine("CREATE PROCEDURE sp_rptInPhieu @Sophieu varchar(20),@Thang int")
            ' The procedure is created encrypted, so its text cannot be read back from the server;
            ' changes have to be made in this generator and reinstalled.
            f.WriteLine("With encryption")
            f.WriteLine("AS")
            ' The nested joins bind from the inside out. PS_ChiTiet B keeps all its lines against
            ' DM_Khohang and against DM_VatTu with DM_LoaiVatTu. It is inner-joined to PS_ChungTu
            ' A on SoPhieu and Thang, and keeps all those lines against DM_DoiTuongCongNo. A line
            ' appears only when its PS_ChungTu row exists; a missing warehouse, item or
            ' DoiTuongCongNo only leaves nulls. The outer left join to DM_bo adds DVTBo, which is
            ' null when BoID has no match.
            f.WriteLine("SELECT E.*,F.DVT as DVTBo from (Select A.*, DM_DoiTuongCongNo.NgayLamviec, DM_DoiTuongCongNo.NguoiDaiDien, " & _
                        " DM_DoiTuongCongNo.Chucvu, DM_DoiTuongCongNo.KhuVucID, " & _
                              " DM_DoiTuongCongNo.DienThoai, DM_DoiTuongCongNo.Fax, DM_DoiTuongCongNo.Email, " & _
                              " B.TKNoID, B.TKCoID, B.VatTuID, B.DVT, B.DonGia, B.SoLuong, B.PhatSinh,B.ThueSuat, " & _
                              " B.DonGiaNT,B.PhatSinhNT,DM_VatTu.TenVatTu,DM_VatTu.GhiChu, B.KhoHangID, " & _
                              " DM_Khohang.TenKhoHang, B.DienGiai, B.LCTT,B.ChietKhau,B.DonGiaChuaCK,B.GiaVon,B.ChiPhiMuaHang,B.TienThueNK, " & _
                              " B.KhoChuyenDen,B.TkDoiUng,B.NoiBo,B.KhongcoThue,B.KhongLenBangKeThue," & _
                              " B.VatTuID_HD,B.TenVattu_HD,B.DVT_HD,B.SoLuong_HD,B.DonGia_HD,B.PhatSinh_HD," & _
                              " B.TenVatTu_ChiTiet_HoaDon,B.ThanhPhamID,B.CongDoanID,B.DoiTuongCongNoID_Chitiet,B.DoiTuongCongnoID_ChiTiet_CanTru,B.TKCongNo_CanTru," & _
                              " DM_VatTu.LoaiVatTuID,DM_LoaiVatTu.TenLoaiVatTu,B.BoID,B.SoLuongBo,B.TenBo_ChiTiet as TenBo" & _
                              " FROM DM_DoiTuongCongNo " & _
                              " RIGHT OUTER JOIN PS_ChungTu " & _
                              " A INNER JOIN " & _
                              " DM_VatTu LEFT OUTER JOIN " & _
                              " DM_LoaiVatTu on DM_LoaiVatTu.ID=DM_VatTu.LoaiVatTuID " & _
                              "  RIGHT OUTER JOIN " & _
                              " DM_Khohang RIGHT OUTER JOIN " & _
                              " PS_ChiTiet B ON DM_Khohang.ID = B.KhoHangID ON DM_VatTu.ID = B.VatTuID " & _
                              " ON A.SoPhieu = B.SoPhieu AND A.Thang = B.Thang ON " & _
                              "  DM_DoiTuongCongNo.ID = A.DoiTuongCongNoID where A.SoPhieu= @SoPhieu and A.Thang=@Thang and " & _
                             " (NoiBo=0 or NoiBo is null or not  NoiBo in (Select ChiInDuLieuThue from Sys_ThongTinKhachhang)))E left join DM_bo F on F.ID=E.BoID")
            f.WriteLine("GO")
            f.Flush()
            f.Close()
            ThucthiSQLFile(sTempFile, objDatabase.Name)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Writes and runs the script for sp_rptHoaDon. It returns the PS_ChiTiet lines of one SoPhieu
    ''' and Thang with the matching PS_BangkeGTGT columns and the item name.
    ''' </summary>
    Private Sub sp_rptHoaDon(ByVal objDatabase As Database)
        Try
            sTempFile = sTempPath & "sp_rptHoaDon.sql"
            sOutPutFile = sTempPath & "sp_rptHoaDon_report.txt"
            If System.IO.File.Exists(sTempFile) = True Then System.IO.File.Delete(sTempFile)
            Dim f As System.IO.StreamWriter = System.IO.File.CreateText(sTempFile)
            f.WriteLine("use [" & Replace(objDatabase.Name, "]", "]]") & "]")
            f.WriteLine("if exists(select * from sysobjects where name='sp_rptHoaDon')")
            f.WriteLine("drop proc sp_rptHoaDon")
            f.WriteLine("go")
            f.WriteLine("CREATE PROCEDURE sp_rptHoaDon  @Sophieu varchar(20),@Thang int")
            f.WriteLine("AS")
            ' The inner join keeps only lines with a PS_BangkeGTGT row of the same Thang and
            ' SoPhieu, and returns a line once per such row. DM_VatTu is left-joined, so lines
            ' without a known item keep a null TenVatTu. The NoiBo filter matches the one in
            ' sp_rptInPhieu.
            f.WriteLine("SELECT  B.*, A.TenDoiTuongCongNo, A.DiaChi, A.MaSoThue, A.SeriHD, A.SoHD, A.NgayPH, DM_VatTu.TenVatTu, A.DoanhSo, A.VAT, A.TienThue, A.DauVao, A.ChiPhi " & _
                        "FROM         PS_ChiTiet B INNER JOIN " & _
                        " PS_BangkeGTGT A ON B.Thang = A.Thang AND B.SoPhieu = A.SoPhieu LEFT OUTER JOIN " & _
                        " DM_VatTu ON B.VatTuID = DM_VatTu.ID " & _
                        " where B.SoPhieu=@SoPhieu and B.Thang=@Thang and " & _
                        " (NoiBo=0 or NoiBo is null or not NoiBo in (Select ChiInDuLieuThue from Sys_ThongTinKhachhang))")
            f.WriteLine("GO")
            f.Flush()
            f.Close()
            ThucthiSQLFile(sTempFile, objDatabase.Name)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Writes and runs the script for sp_rptNguoiDung; its inner join leaves out any Sys_NguoiDung
    ''' row whose GroupID has no Sys_Nhom row.
    ''' </summary>
    Private Sub sp_rptNguoiDung(ByVal objDatabase As Database)
        Try
            sTempFile = sTempPath & "sp_rptNguoiDung.sql"
            sOutPutFile = sTempPath & "sp_rptNguoiDung_report.txt"
            If System.IO.File.Exists(sTempFile) = True Then System.IO.File.Delete(sTempFile)
            Dim f As System.IO.StreamWriter = System.IO.File.CreateText(sTempFile)
            f.WriteLine("use [" & Replace(objDatabase.Name, "]", "]]") & "]")
            f.WriteLine("if exists(select * from sysobjects where name='sp_rptNguoiDung')")
            f.WriteLine("drop proc sp_rptNguoiDung")
            f.WriteLine("go")
            f.WriteLine("CREATE PROCEDURE sp_rptNguoiDung")
            f.WriteLine("AS")
            f.WriteLine("SELECT     B.*, A.GroupName AS GroupName FROM   Sys_Nhom A INNER JOIN Sys_NguoiDung B ON A.GroupID = B.GroupID")
            f.WriteLine("GO")
            f.Flush()
            f.Close()
            ThucthiSQLFile(sTempFile, objDatabase.Name)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Writes and runs the script for sp_rptVatTu, listing DM_VatTu rows with KieuVatTu and
    ''' TenLoaiVatTu. Items whose LoaiVatTuID has no DM_LoaiVatTu row are left out by the inner
    ''' join.
    ''' </summary>
    Private Sub sp_rptVatTu(ByVal objDatabase As Database)
        Try
            sTempFile = sTempPath & "sp_rptVatTu.sql"
            sOutPutFile = sTempPath & "sp_rptVatTu_report.txt"
            If System.IO.File.Exists(sTempFile) = True Then System.IO.File.Delete(sTempFile)
            Dim f As System.IO.StreamWriter = System.IO.File.CreateText(sTempFile)
            f.WriteLine("use [" & Replace(objDatabase.Name, "]", "]]") & "]")
            f.WriteLine("if exists(select * from sysobjects where name='sp_rptVatTu')")
            f.WriteLine("drop proc sp_rptVatTu")
            f.WriteLine("go")
            f.WriteLine("CREATE PROCEDURE sp_rptVatTu")
            f.WriteLine("AS")
            f.WriteLine("SELECT     A.*, B.KieuVatTu AS KieuVatTu, B.TenLoaiVatTu AS TenLoaiVatTu FROM         DM_LoaiVatTu B INNER JOIN  DM_VatTu A ON B.ID = A.LoaiVatTuID")
            f.WriteLine("GO")
            f.Flush()
            f.Close()
            ThucthiSQLFile(sTempFile, objDatabase.Name)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Writes and runs the script for sp_rptDoiTuongCongNo, listing DM_DoiTuongCongNo rows with
    ''' their type name, area and the area's NhanVienKD.
    ''' </summary>
    Private Sub sp_rptDoiTuongCongNo(ByVal objDatabase As Database)
        Try
            sTempFile = sTempPath & "sp_rptDoiTuongCongNo.sql"
            sOutPutFile = sTempPath & "sp_rptDoiTuongCongNo_report.txt"
            If System.IO.File.Exists(sTempFile) = True Then System.IO.File.Delete(sTempFile)
            Dim f As System.IO.StreamWriter = System.IO.File.CreateText(sTempFile)
            f.WriteLine("use [" & Replace(objDatabase.Name, "]", "]]") & "]")
            f.WriteLine("if exists(select * from sysobjects where name='sp_rptDoiTuongCongNo')")
            f.WriteLine("drop proc sp_rptDoiTuongCongNo")
            f.WriteLine("go")
            f.WriteLine("CREATE PROCEDURE sp_rptDoiTuongCongNo")
            f.WriteLine("AS")
            ' The right join keeps every DM_DoiTuongCongNo row even without a type. DM_KhuVuc is
            ' right-joined to DM_NhanVienKD, so an area without one keeps a null TenNhanVienKD.
            ' That pair is left-joined on KhuVucID, so rows without a matching area keep null area
            ' columns.
            f.WriteLine("SELECT     A.*, C.TenKhuVuc AS TenKhuVuc, C.NhanVienKDID AS NhanVienKDID, D.TenNhanVienKD AS TenNhanVienKD, " & _
                        " B.TenLoaiDoiTuongCongNo AS TenLoaiDoiTuongCongNo FROM         DM_LoaiDoiTuongCongNo B RIGHT OUTER JOIN " & _
                        "DM_DoiTuongCongNo A ON B.ID = A.LoaiDoiTuongCongNoID LEFT OUTER JOIN " & _
                        "DM_NhanVienKD D RIGHT OUTER JOIN DM_KhuVuc C ON D.ID = C.NhanVienKDID ON A.KhuVucID = C.ID")
            f.WriteLine("GO")
            f.Flush()
            f.Close()
            ThucthiSQLFile(sTempFile, objDatabase.Name)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Writes and runs the script for sp_ChungTuMoiNhat. Through output parameters, it returns the
    ''' numbers of the PS_ChungTu row with the highest ViTri for a ChungTuID and Thang.
    ''' </summary>
    Private Sub sp_ChungTuMoiNhat(ByVal objDatabase As Database)
        Try
            ' The script and output files carry the sp_rpt prefix, while the procedure itself is
            ' named sp_ChungTuMoiNhat.
            sTempFile = sTempPath & "sp_rptChungTuMoiNhat.sql"
            sOutPutFile = sTempPath & "sp_rptChungTuMoiNhat_report.txt"
            If System.IO.File.Exists(sTempFile) = True Then System.IO.File.Delete(sTempFile)
            Dim f As System.IO.StreamWriter = System.IO.File.CreateText(sTempFile)
            f.WriteLine("use [" & Replace(objDatabase.Name, "]", "]]") & "]")
            f.WriteLine("if exists(Select * from sysobjects where name='sp_ChungTuMoiNhat' and type='p')")
            f.WriteLine("drop proc sp_ChungTuMoiNhat")
            f.WriteLine("go")
            ' The caller reads SoPhieu, SoCT, VAT_So and VAT_Seri back from the four output
            ' parameters after the call.
            f.WriteLine("create proc sp_ChungTuMoiNhat @ChungTuID varchar(10),@Thang int,@SoPhieu varchar(50) output,@SoCT varchar(50) output,@VAT_So varchar(50) output,@VAT_Seri varchar(50) output")
            f.WriteLine("as")
            ' The subquery finds the highest ViTri for the pair and the outer select reads that
            ' row. When the pair has no rows nothing is assigned, and the outputs keep the values
            ' the caller passed in. When several rows share the highest ViTri, the outputs hold
            ' values from whichever row is read last.
            f.WriteLine("Select @SoPhieu=SoPhieu,@SoCT=SoCT,@VAT_So=VAT_So,@VAT_Seri=VAT_Seri from PS_ChungTu where ViTri=(Select Max(ViTri) as ViTriMax from PS_ChungTu where ChungTuID=@ChungTuID  and Thang=@Thang) and ChungTuID=@ChungTuID and Thang=@Thang")
            f.WriteLine("GO")
            f.Flush()
            f.Close()
            ThucthiSQLFile(sTempFile, objDatabase.Name)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Writes and runs the script for sp_rptChamCong, returning TL_ChamCong rows with TenNhanVien
    ''' and PhongBan. Rows whose NhanVienID has no TL_NhanVien row are left out by the inner join.
    ''' </summary>
    Private Sub sp_rptChamCong(ByVal objDatabase As Database)
        Try
            sTempFile = sTempPath & "sp_rptChamCong.sql"
            sOutPutFile = sTempPath & "sp_rptChamCong_report.txt"
            If System.IO.File.Exists(sTempFile) = True Then System.IO.File.Delete(sTempFile)
            Dim f As System.IO.StreamWriter = System.IO.File.CreateText(sTempFile)
            f.WriteLine("use [" & Replace(objDatabase.Name, "]", "]]") & "]")
            f.WriteLine("if exists(select * from sysobjects where name='sp_rptChamCong')")
            f.WriteLine("drop proc sp_rptChamCong")
            f.WriteLine("go")
            f.WriteLine("CREATE PROCEDURE sp_rptChamCong")
            f.WriteLine("AS")
            f.WriteLine("SELECT     A.*, B.TenNhanVien,B.PhongBan FROM   TL_ChamCong A INNER JOIN TL_NhanVien B ON A.NhanVienID = B.ID")
            f.WriteLine("GO")
            f.Flush()
            f.Close()
            ThucthiSQLFile(sTempFile, objDatabase.Name)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Writes and runs the script for sp_rptBangCanDoiPhatSinh. It returns one row per distinct
    ''' TKID, account levels and MaCty in the filtered BC_TongHop, with DauKy, NoTrongKy, CoTrongKy
    ''' and CuoiKy. DauKy is split into NoDauKy and CoDauKy, and CuoiKy into NoCuoiKy and CoCuoiKy.
    ''' The three generators that follow use the same query with a different grouping key.
    ''' </summary>
    Private Sub sp_rptBangCanDoiPhatSinh(ByVal objDatabase As Database)
        Try
            sTempFile = sTempPath & "sp_rptBangCanDoiPhatSinh.sql"
            sOutPutFile = sTempPath & "sp_rptBangCanDoiPhatSinh_report.txt"
            If System.IO.File.Exists(sTempFile) = True Then System.IO.File.Delete(sTempFile)
            Dim f As System.IO.StreamWriter = System.IO.File.CreateText(sTempFile)
            f.WriteLine("use [" & Replace(objDatabase.Name, "]", "]]") & "]")
            f.WriteLine("if exists(select * from sysobjects where name='sp_rptBangCanDoiPhatSinh')")
            f.WriteLine("drop proc sp_rptBangCanDoiPhatSinh")
            f.WriteLine("go")
            f.WriteLine("CREATE PROCEDURE sp_rptBangCanDoiPhatSinh @DieuKien nvarchar(500),@TuNgay smalldatetime,@DenNgay smalldatetime")
            f.WriteLine("AS ")
            f.WriteLine("declare @Sql nvarchar(4000) ")
            f.WriteLine("declare @ChuoiTuNgay varchar(30) ")
            f.WriteLine("set @ChuoiTuNgay =cast(@TuNgay as varchar(30))")
            f.WriteLine("declare @ChuoiDenNgay varchar(30) ")
            f.WriteLine("set @ChuoiDenNgay =cast(@DenNgay as varchar(30))")
            ' Same default as in the other reports: the condition must start with where because
            ' every pasted copy is followed by and-terms.
            f.WriteLine("if @DieuKien='' set @DieuKien='where len(TKID)<>0'")
            ' DauKy and CuoiKy here are sum(PhatSinh*NoCo) without a sign flip. The case
            ' expressions put a negative balance in the No column and a positive one in the Co
            ' column: DauKy -70 gives NoDauKy 70 and CoDauKy 0, while DauKy 40 gives NoDauKy 0 and
            ' CoDauKy 40. A null balance falls into neither branch and becomes 0 in both. NgayNhap
            ' carries TuNgay, not DenNgay. Names for TKGoc, TKCap2 and TKCap3 come from left
            ' joins, so missing accounts only leave nulls.
            f.WriteLine("set @Sql='Select Month('''+@ChuoiDenNgay+''') as Thang,'''+@ChuoiTuNgay+''' as NgayNhap,H1.TenTaiKhoan,H1.TenEng,H2.TenTaiKhoan as TenTKCap2,H2.TenEng as TenTKCap2Eng,H3.TenTaiKhoan as TenTKCap3,H3.TenEng as TenTKcap3Eng,G.* from (Select F.*,case when DauKy<0 then -DauKy else 0 end NodauKy,case when DauKy>0 then DauKy else 0 end CoDauKy,case when CuoiKy<0 then -CuoiKy else 0 end NoCuoiKy,case when CuoiKy>0 then CuoiKy else 0 end CoCuoiKy from (Select A.*,(Select sum(PhatSinh*NoCo) from BC_tonghop B ' + @DieuKien +' and B.TKID=A.TKID and B.MaCty=A.MaCty and ngaynhap<'''+@ChuoiTuNgay+''') DauKy,(Select sum(PhatSinh) from BC_tonghop B ' + @DieuKien +' and B.TKID=A.TKID and B.MaCty=A.MaCty and ngaynhap>='''+@ChuoiTuNgay+'''  and NgayNhap<='''+@ChuoiDenNgay+''' and NoCo=-1) NoTrongKy,(Select sum(PhatSinh) from BC_tonghop B ' + @DieuKien +' and B.TKID=A.TKID and B.MaCty=A.MaCty and ngaynhap>='''+@ChuoiTuNgay+'''  and NgayNhap<= '''+@ChuoiDenNgay+'''  and NoCo=1) CoTrongKy,(Select sum(PhatSinh*NoCo) from BC_tonghop B ' + @DieuKien +' and B.TKID=A.TKID and B.MaCty=A.MaCty and ngaynhap<= '''+@ChuoiDenNgay+''' ) CuoiKy from (select Distinct TKID,TenTK,TenTKEng,TkGoc,TKCap2,TKCap3,MaCty,TenCty  from BC_Tonghop ' + @DieuKien +') A) F) G  left join DM_TaiKhoan H1 on G.TKGoc=H1.Sohieu  left join DM_TaiKhoan H2 on G.TKCap2=H2.Sohieu  left join DM_TaiKhoan H3 on G.TKCap3=H3.Sohieu  where not (NoDauKy=0 and CoDauky=0 and NoTrongKy=0 and CoTrongKy=0 and NoCuoiKy=0 and CoCuoiKy=0)'")
            ' The fixed text plus five copies of @DieuKien must fit in the 4000 characters of @Sql
            ' before it is executed.
            f.WriteLine("Exec(@Sql)")
            f.WriteLine("GO")
            f.Flush()
            f.Close()
            ThucthiSQLFile(sTempFile, objDatabase.Name)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Writes and runs the script for sp_rptBangCanDoiPhatSinh_Cap1, the same report grouped only
    ''' by TKGoc and MaCty, so all accounts sharing a TKGoc are added into one row.
    ''' </summary>
    Private Sub sp_rptBangCanDoiPhatSinh_Cap1(ByVal objDatabase As Database)
        Try
            sTempFile = sTempPath & "sp_rptBangCanDoiPhatSinh_Cap1.sql"
            sOutPutFile = sTempPath & "sp_rptBangCanDoiPhatSinh_Cap1_report.txt"
            If System.IO.File.Exists(sTempFile) = True Then System.IO.File.Delete(sTempFile)
            Dim f As System.IO.StreamWriter = System.IO.File.CreateText(sTempFile)
            f.WriteLine("use [" & Replace(objDatabase.Name, "]", "]]") & "]")
            f.WriteLine("if exists(select * from sysobjects where name='sp_rptBangCanDoiPhatSinh_Cap1')")
            f.WriteLine("drop proc sp_rptBangCanDoiPhatSinh_Cap1")
            f.WriteLine("go")
            f.WriteLine("CREATE PROCEDURE sp_rptBangCanDoiPhatSinh_Cap1 @DieuKien nvarchar(500),@TuNgay smalldatetime,@DenNgay smalldatetime")
            f.WriteLine("AS ")
            f.WriteLine("declare @ChuoiTuNgay varchar(30) ")
            f.WriteLine("set @ChuoiTuNgay =cast(@TuNgay as varchar(30))")
            f.WriteLine("declare @ChuoiDenNgay varchar(30) ")
            f.WriteLine("set @ChuoiDenNgay =cast(@DenNgay as varchar(30))")
            f.WriteLine("if @DieuKien='' set @DieuKien='where len(TKID)<>0'")
            f.WriteLine("declare @Sql nvarchar(4000) ")
            ' The subqueries match on B.TKGoc=A.TKGoc, so two accounts under one TKGoc with DauKy
            ' -50 and 20 give a single row with DauKy -30 and NoDauKy 30. The inner join to
            ' DM_TaiKhoan drops any TKGoc without an account row.
            f.WriteLine("set @Sql='Select Month('''+@ChuoiDenNgay+''') as Thang,'''+@ChuoiTuNgay+''' as NgayNhap,H.TenTaiKhoan,H.TenEng,G.* from (Select F.*,case when DauKy<0 then -DauKy else 0 end NodauKy,case when DauKy>0 then DauKy else 0 end CoDauKy,case when CuoiKy<0 then -CuoiKy else 0 end NoCuoiKy,case when CuoiKy>0 then CuoiKy else 0 end CoCuoiKy from (Select A.*,(Select sum(PhatSinh*NoCo) from BC_tonghop B ' + @DieuKien +' and B.TKGoc=A.TKGoc and B.MaCty=A.MaCty and ngaynhap<'''+@ChuoiTuNgay+''' ) DauKy,(Select sum(PhatSinh) from BC_tonghop B ' + @DieuKien +' and B.TKGoc=A.TKGoc and B.MaCty=A.MaCty and ngaynhap>='''+@ChuoiTuNgay+'''  and NgayNhap<='''+@ChuoiDenNgay+''' and NoCo=-1) NoTrongKy,(Select sum(PhatSinh) from BC_tonghop B ' + @DieuKien +' and B.TKGoc=A.TKGoc and B.MaCty=A.MaCty and ngaynhap>='''+@ChuoiTuNgay+'''  and NgayNhap<= '''+@ChuoiDenNgay+'''  and NoCo=1) CoTrongKy,(Select sum(PhatSinh*NoCo) from BC_tonghop B ' + @DieuKien +' and B.TKGoc=A.TKGoc and B.MaCty=A.MaCty and ngaynhap<= '''+@ChuoiDenNgay+''' ) CuoiKy from  (select Distinct TkGoc,MaCty,TenCty from BC_Tonghop ' + @DieuKien +') A) F) G inner join DM_TaiKhoan H  on G.TKGoc=H.Sohieu where not (NoDauKy=0 and CoDauky=0 and NoTrongKy=0 and CoTrongKy=0 and NoCuoiKy=0 and CoCuoiKy=0)'")
            f.WriteLine("exec(@Sql)")
            f.WriteLine("GO")
            f.Flush()
            f.Close()
            ThucthiSQLFile(sTempFile, objDatabase.Name)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Writes and runs the script for sp_rptBangCanDoiPhatSinh_VuViec, the per-TKID report further
    ''' split by YeuToQuanLyID and TenYeuToQuanLy.
    ''' </summary>
    Private Sub sp_rptBangCanDoiPhatSinh_VuViec(ByVal objDatabase As Database)
        Try
            sTempFile = sTempPath & "sp_rptBangCanDoiPhatSinh_VuViec.sql"
            sOutPutFile = sTempPath & "sp_rptBangCanDoiPhatSinh_VuViec_report.txt"
            If System.IO.File.Exists(sTempFile) = True Then System.IO.File.Delete(sTempFile)
            Dim f As System.IO.StreamWriter = System.IO.File.CreateText(sTempFile)
            f.WriteLine("use [" & Replace(objDatabase.Name, "]", "]]") & "]")
            f.WriteLine("if exists(select * from sysobjects where name='sp_rptBangCanDoiPhatSinh_VuViec')")
            f.WriteLine("drop proc sp_rptBangCanDoiPhatSinh_VuViec")
            f.WriteLine("go")
            f.WriteLine("CREATE PROCEDURE sp_rptBangCanDoiPhatSinh_VuViec @DieuKien nvarchar(500),@TuNgay smalldatetime,@DenNgay smalldatetime")
            f.WriteLine("AS ")
            f.WriteLine("declare @Sql nvarchar(4000) ")
            f.WriteLine("declare @ChuoiTuNgay varchar(30) ")
            f.WriteLine("set @ChuoiTuNgay =cast(@TuNgay as varchar(30))")
            f.WriteLine("declare @ChuoiDenNgay varchar(30) ")
            f.WriteLine("set @ChuoiDenNgay =cast(@DenNgay as varchar(30))")
            f.WriteLine("if @DieuKien='' set @DieuKien='where len(TKID)<>0'")
            ' Each figure also matches YeuToQuanLyID and TenYeuToQuanLy with =. A group where
            ' either is null therefore matches no rows in the subqueries, so all four figures come
            ' back null and the No and Co balance columns read 0.
            f.WriteLine("set @Sql='Select Month('''+@ChuoiDenNgay+''') as Thang,'''+@ChuoiTuNgay+''' as NgayNhap,H1.TenTaiKhoan,H1.TenEng,H2.TenTaiKhoan as TenTKCap2,H2.TenEng as TenTKCap2Eng,H3.TenTaiKhoan as TenTKCap3,H3.TenEng as TenTKcap3Eng,G.* from (Select F.*,case when DauKy<0 then -DauKy else 0 end NodauKy,case when DauKy>0 then DauKy else 0 end CoDauKy,case when CuoiKy<0 then -CuoiKy else 0 end NoCuoiKy,case when CuoiKy>0 then CuoiKy else 0 end CoCuoiKy from (Select A.*,(Select sum(PhatSinh*NoCo) from BC_tonghop B ' + @DieuKien +' and B.TKID=A.TKID and B.MaCty=A.MaCty and B.YeuToQuanLyID=A.YeuToQuanLyID and B.TenYeuToQuanLy=A.TenYeuToQuanLy and ngaynhap<'''+@ChuoiTuNgay+''' ) DauKy,(Select sum(PhatSinh) from BC_tonghop B ' + @DieuKien +' and B.TKID=A.TKID and B.MaCty=A.MaCty and B.YeuToQuanLyID=A.YeuToQuanLyID and B.TenYeuToQuanLy=A.TenYeuToQuanLy and ngaynhap>='''+@ChuoiTuNgay+'''  and NgayNhap<='''+@ChuoiDenNgay+''' and NoCo=-1) NoTrongKy,(Select sum(PhatSinh) from BC_tonghop B ' + @DieuKien +' and B.TKID=A.TKID and B.MaCty=A.MaCty and B.YeuToQuanLyID=A.YeuToQuanLyID and B.TenYeuToQuanLy=A.TenYeuToQuanLy and ngaynhap>='''+@ChuoiTuNgay+'''  and NgayNhap<= '''+@ChuoiDenNgay+'''  and NoCo=1) CoTrongKy,(Select sum(PhatSinh*NoCo) from BC_tonghop B ' + @DieuKien +' and B.TKID=A.TKID and B.MaCty=A.MaCty and B.YeuToQuanLyID=A.YeuToQuanLyID and B.TenYeuToQuanLy=A.TenYeuToQuanLy and ngaynhap<= '''+@ChuoiDenNgay+''' ) CuoiKy from (select Distinct TKID,TenTK,TenTKEng,TkGoc,TKcap2,TKCap3 ,MaCty,TenCty,YeuToQuanLyID,TenYeuToQuanLy from BC_Tonghop ' + @DieuKien +') A) F) G  left join DM_TaiKhoan H1 on G.TKGoc=H1.Sohieu  left join DM_TaiKhoan H2 on G.TKCap2=H2.Sohieu  left join DM_TaiKhoan H3 on G.TKCap3=H3.Sohieu  where not (NoDauKy=0 and CoDauky=0 and NoTrongKy=0 and CoTrongKy=0 and NoCuoiKy=0 and CoCuoiKy=0)'")
            f.WriteLine("exec(@Sql)")
            f.WriteLine("GO")
            f.Flush()
            f.Close()
            ThucthiSQLFile(sTempFile, objDatabase.Name)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Writes and runs the script for sp_rptBangCanDoiPhatSinh_VuViec_Cap1, which groups by TKGoc,
    ''' MaCty, YeuToQuanLyID and TenYeuToQuanLy, combining the Cap1 and VuViec keys.
    ''' </summary>
    Private Sub sp_rptBangCanDoiPhatSinh_VuViec_Cap1(ByVal objDatabase As Database)
        Try
            sTempFile = sTempPath & "sp_rptBangCanDoiPhatSinh_VuViec_Cap1.sql"
            sOutPutFile = sTempPath & "sp_rptBangCanDoiPhatSinh_VuViec_Cap1_report.txt"
            If System.IO.File.Exists(sTempFile) = True Then System.IO.File.Delete(sTempFile)
            Dim f As System.IO.StreamWriter = System.IO.File.CreateText(sTempFile)
            f.WriteLine("use [" & Replace(objDatabase.Name, "]", "]]") & "]")
            f.WriteLine("if exists(select * from sysobjects where name='sp_rptBangCanDoiPhatSinh_VuViec_Cap1')")
            f.WriteLine("drop proc sp_rptBangCanDoiPhatSinh_VuViec_Cap1")
            f.WriteLine("go")
            f.WriteLine("CREATE PROCEDURE sp_rptBangCanDoiPhatSinh_VuViec_Cap1 @DieuKien nvarchar(500),@TuNgay smalldatetime,@DenNgay smalldatetime")
            f.WriteLine("AS ")
            f.WriteLine("declare @Sql nvarchar(4000) ")
            f.WriteLine("declare @ChuoiTuNgay varchar(30) ")
            f.WriteLine("set @ChuoiTuNgay =cast(@TuNgay as varchar(30))")
            f.WriteLine("declare @ChuoiDenNgay varchar(30) ")
            f.WriteLine("set @ChuoiDenNgay =cast(@DenNgay as varchar(30))")
            f.WriteLine("if @DieuKien='' set @DieuKien='where len(TKID)<>0'")
            ' Sums combine every account under a TKGoc for each YeuToQuanLyID and TenYeuToQuanLy
            ' pair. As in the VuViec version, a null in either key leaves the figures null. As in
            ' Cap1, a TKGoc without a DM_TaiKhoan row is dropped by the inner join.
            f.WriteLine("set @Sql='Select Month('''+@ChuoiDenNgay+''') as Thang,'''+@ChuoiTuNgay+''' as NgayNhap,H.TenTaiKhoan,H.TenEng,G.* from (Select F.*,case when DauKy<0 then -DauKy else 0 end NodauKy,case when DauKy>0 then DauKy else 0 end CoDauKy,case when CuoiKy<0 then -CuoiKy else 0 end NoCuoiKy,case when CuoiKy>0 then CuoiKy else 0 end CoCuoiKy from (Select A.*,(Select sum(PhatSinh*NoCo) from BC_tonghop B ' + @DieuKien +' and B.TKGoc=A.TKGoc and B.MaCty=A.MaCty and B.YeuToQuanLyID=A.YeuToQuanLyID and B.TenYeuToQuanLy=A.TenYeuToQuanLy and ngaynhap<'''+@ChuoiTuNgay+''' ) DauKy,(Select sum(PhatSinh) from BC_tonghop B  ' + @DieuKien +' and B.TKGoc=A.TKGoc and B.MaCty=A.MaCty and B.YeuToQuanLyID=A.YeuToQuanLyID and B.TenYeuToQuanLy=A.TenYeuToQuanLy  and ngaynhap>='''+@ChuoiTuNgay+'''  and NgayNhap<='''+@ChuoiDenNgay+''' and NoCo=-1) NoTrongKy,(Select sum(PhatSinh) from BC_tonghop B  ' + @DieuKien +' and B.TKGoc=A.TKGoc and B.MaCty=A.MaCty and B.YeuToQuanLyID=A.YeuToQuanLyID and B.TenYeuToQuanLy=A.TenYeuToQuanLy and ngaynhap>='''+@ChuoiTuNgay+'''  and NgayNhap<= '''+@ChuoiDenNgay+'''  and NoCo=1) CoTrongKy,(Select sum(PhatSinh*NoCo) from BC_tonghop B  ' + @DieuKien +' and B.TKGoc=A.TKGoc and B.MaCty=A.MaCty and B.YeuToQuanLyID=A.YeuToQuanLyID and B.TenYeuToQuanLy=A.TenYeuToQuanLy and ngaynhap<= '''+@ChuoiDenNgay+''' ) CuoiKy from (select Distinct TkGoc,MaCty,TenCty,YeuToQuanLyID,TenYeuToQuanLy from BC_Tonghop ' + @DieuKien +' ) A) F) G  inner join DM_TaiKhoan H  on G.TKGoc=H.Sohieu where not (NoDauKy=0 and CoDauky=0 and NoTrongKy=0 and CoTrongKy=0 and NoCuoiKy=0 and CoCuoiKy=0)'")
            f.WriteLine("exec(@Sql)")
            f.WriteLine("GO")
            f.Flush()
            f.Close()
            ThucthiSQLFile(sTempFile, objDatabase.Name)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

End Module
