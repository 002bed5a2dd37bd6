''' <summary>
''' Installs a fixed set of SQL Server triggers into the given database. For each trigger it writes
''' a T-SQL script to a file under sTempPath and passes that file's path and the database name to
''' ThucthiSQLFile. ThietLap_Trigger is the only public entry, and it calls the eight private
''' builders in turn. The builders all assign the shared sTempFile and sOutPutFile before writing,
''' so they must run one at a time. Each script drops any trigger of the same name before recreating
''' it, so running the setup again replaces the triggers rather than failing on them.
''' </summary>
Module ThietLapTrigger
    ''' <summary>
    ''' Runs the eight builders in a fixed order. Each builder catches its own exceptions and shows
    ''' them in a message box, so one failed script does not stop the later ones. The caller is not
    ''' told which triggers were actually installed.
    ''' </summary>
    Public Sub ThietLap_Trigger(ByVal objDatabase As SQLDMO.Database)
        Call trg_ThemMaVatTu(objDatabase)
        Call trg_SuaMaVatTu(objDatabase)
        Call trg_CapNhatChungTu(objDatabase)
        Call trg_XoaChungTu(objDatabase)
        Call trg_CapNhatChiTiet(objDatabase)
        Call trg_CapNhatChiTiet_AD(objDatabase)
        Call trg_CapNhatChungTu_AD(objDatabase)
        Call trg_SuaMaDoiTuongCongno(objDatabase)
    End Sub
    ''' <summary>
    ''' Follows the pattern every builder below repeats: set the shared file names, write the
    ''' script, flush and close the writer, then run the file. Closing comes before ThucthiSQLFile
    ''' so that all buffered lines are written to disk when the file is read.
    ''' </summary>
    Private Sub trg_ThemMaVatTu(ByVal objDatabase As SQLDMO.Database)
        Try
            sTempFile = sTempPath & "trg_ThemMaVatTu.sql"
            sOutPutFile = sTempPath & "trg_ThemMaVatTu_report.txt"
            If IO.File.Exists(sTempFile) = True Then
                IO.File.Delete(sTempFile)
            End If

            Dim F As IO.StreamWriter = IO.File.CreateText(sTempFile)
            ' The name is written as a bracketed identifier with each ] doubled, so a database
            ' named A]B becomes [A]]B] and the USE still parses.
            F.WriteLine("use [" & Replace(objDatabase.Name, "]", "]]") & "]")
            ' Checking sysobjects for an existing trigger of type TR makes the drop conditional,
            ' so a first run on a new database does not fail. The GO after the drop is needed
            ' because CREATE TRIGGER must be the first statement of its batch.
            F.WriteLine("IF EXISTS (SELECT name FROM sysobjects WHERE name = N'trg_ThemMaVatTu' AND type = 'TR')")
            F.WriteLine("DROP TRIGGER trg_ThemMaVatTu")
            F.WriteLine("GO")
            F.WriteLine("CREATE TRIGGER trg_ThemMaVatTu ON DM_VatTu FOR INSERT ")
            F.WriteLine("AS")
            F.WriteLine("Begin")
            ' Only new items whose TKKho begins with 155 are copied, so TKKho 1551 is copied and
            ' 1521 is not. A multi-row insert copies every qualifying row in one statement. An
            ' item that gets a 155 account only through a later update gets no row from this
            ' trigger.
            F.WriteLine("Insert into GT_DM_ThanhPham(ID,TenThanhPham,GiaBan,DVT,GhiChu) " & _
                        " Select ID,TenVatTu,GiaBan,DVT,GhiChu from inserted where left(TKKho,3)='155'")
            F.WriteLine("End")
            F.WriteLine("GO")
            F.Flush()
            F.Close()
            ThucthiSQLFile(sTempFile, objDatabase.Name)

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    Private Sub trg_SuaMaVatTu(ByVal objDatabase As SQLDMO.Database)
        Try
            sTempFile = sTempPath & "trg_SuaMaVatTu.sql"
            sOutPutFile = sTempPath & "trg_SuaMaVatTu_report.txt"
            If IO.File.Exists(sTempFile) = True Then
                IO.File.Delete(sTempFile)
            End If

            Dim F As IO.StreamWriter = IO.File.CreateText(sTempFile)
            F.WriteLine("use [" & Replace(objDatabase.Name, "]", "]]") & "]")
            F.WriteLine("IF EXISTS (SELECT name FROM sysobjects WHERE name = N'trg_SuaMaVatTu' AND type = 'TR')")
            F.WriteLine("DROP TRIGGER trg_SuaMaVatTu")
            F.WriteLine("GO")
            ' Only items whose stock account starts with 155 are mirrored into GT_DM_ThanhPham.
            ' Rows are matched on ID, every updated item with its own row.
            F.WriteLine("CREATE TRIGGER trg_SuaMaVatTu ON DM_VatTu FOR UPDATE ")
            F.WriteLine("AS")
            F.WriteLine("Begin")
            ' GiaBan is not refreshed here; only name, unit and note are. An updated 155 item with
            ' no matching ID in GT_DM_ThanhPham is skipped by the inner join rather than added.
            F.WriteLine("Update A set TenThanhPham=B.TenVatTu,DVT=B.DVT,GhiChu=B.GhiChu from GT_DM_ThanhPham A inner join inserted B on A.ID=B.ID where left(B.TKKho,3)='155'")
            F.WriteLine("End")
            F.WriteLine("GO")
            F.Flush()
            F.Close()
            ThucthiSQLFile(sTempFile, objDatabase.Name)

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Refuses any insert, update or delete on PS_ChungTu whose rows fall in a month that
    ''' Sys_KhoaSo marks with KhoaSo=1.
    ''' </summary>
    Private Sub trg_CapNhatChungTu(ByVal objDatabase As SQLDMO.Database)
        Try
            sTempFile = sTempPath & "trg_CapNhatChungTu.sql"
            sOutPutFile = sTempPath & "trg_CapNhatChungTu_report.txt"
            If IO.File.Exists(sTempFile) = True Then
                IO.File.Delete(sTempFile)
            End If

            Dim F As IO.StreamWriter = IO.File.CreateText(sTempFile)
            F.WriteLine("use [" & Replace(objDatabase.Name, "]", "]]") & "]")
            F.WriteLine("IF EXISTS (SELECT name FROM sysobjects WHERE name = N'trg_CapNhatChungTu' AND type = 'TR')")
            F.WriteLine("DROP TRIGGER trg_CapNhatChungTu")
            F.WriteLine("GO")
            F.WriteLine("CREATE TRIGGER trg_CapNhatChungTu ON PS_ChungTu FOR DELETE, INSERT, UPDATE ")
            F.WriteLine("AS ")
            F.WriteLine("BEGIN")
            F.WriteLine("declare @Thang 		int")
            F.WriteLine("declare @Message 		nvarchar(100)")
            F.WriteLine("declare @SoPhieu 		varchar(100)")
            F.WriteLine("--trường hợp xóa")
            ' On UPDATE, both deleted and inserted hold rows, so the old month and the new month
            ' are both checked. A voucher can be moved neither out of nor into a closed month.
            ' Every row of the statement is looked at: @Thang takes a closed month among them, or
            ' null when there is none.
            F.WriteLine("if exists(Select * from deleted)")
            F.WriteLine("begin")
            ' Example: months 3 and 5 are closed and the deleted rows lie in months 2 and 5, so
            ' @Thang becomes 5 and the message names month 5. With rows only in month 2, @Thang
            ' stays null, the Thang=@Thang test matches nothing and the delete goes through.
            F.WriteLine("select @Thang=max(Thang) from deleted where Thang in (Select Thang from Sys_KhoaSo where KhoaSo=1)")
            F.WriteLine("if exists(Select KhoaSo from Sys_KhoaSo where Thang=@Thang and KhoaSo=1)")
            F.WriteLine("  Begin")
            F.WriteLine("  Set @Message=N'Thang ' + cast(@Thang as varchar(2)) + N' da khoa so.Vui long mo khoa so de dieu chinh du lieu'")
            ' Severity 16 returns the message to the client as an error. ROLLBACK TRANSACTION
            ' inside a trigger undoes the whole transaction, including work done by other triggers
            ' on the same statement, such as the cascade deletes of trg_XoaChungTu.
            F.WriteLine("RAISERROR (@Message, 16, 1)")
            F.WriteLine("ROLLBACK TRANSACTION")
            F.WriteLine("End")
            F.WriteLine("End")
            F.WriteLine("--trường hợp thêm,thay đổi")
            F.WriteLine("if exists(Select * from inserted)")
            F.WriteLine("  begin")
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
    ''' <summary>
    ''' On each delete from PS_ChungTu, removes the rows in ten PS_ tables that refer to the deleted
    ''' vouchers, so those tables keep no rows pointing at a voucher that is gone.
    ''' </summary>
    Private Sub trg_XoaChungTu(ByVal objDatabase As SQLDMO.Database)
        Try
            sTempFile = sTempPath & "trg_XoaChungTu.sql"
            sOutPutFile = sTempPath & "trg_XoaChungTu_report.txt"
            If IO.File.Exists(sTempFile) = True Then
                IO.File.Delete(sTempFile)
            End If

            Dim F As IO.StreamWriter = IO.File.CreateText(sTempFile)
            F.WriteLine("use [" & Replace(objDatabase.Name, "]", "]]") & "]")
            F.WriteLine("IF EXISTS (SELECT name FROM sysobjects WHERE name = N'trg_XoaChungTu' AND type = 'TR')")
            F.WriteLine("DROP TRIGGER trg_XoaChungTu")
            F.WriteLine("GO")
            F.WriteLine("CREATE TRIGGER trg_XoaChungTu ON PS_ChungTu FOR DELETE")
            F.WriteLine("AS ")
            F.WriteLine("BEGIN")
            F.WriteLine("declare @Thang 		int")
            F.WriteLine("declare @Message 		nvarchar(100)")
            F.WriteLine("--trường hợp xóa")
            ' A FOR DELETE trigger also fires when the statement removes no rows. This test skips
            ' all ten deletes in that case.
            F.WriteLine("if exists(Select * from deleted)")
            F.WriteLine("begin")
            ' Rows are matched to the deleted vouchers on both SoPhieu and Thang.
            F.WriteLine("Delete A from PS_ThanhToanHoaDon A inner join deleted D on " & _
                        " (A.SoPhieuHD=D.SoPhieu and A.ThangHD=D.Thang) or " & _
                        " (A.SoPhieuTT=D.SoPhieu and A.ThangTT=D.Thang)")
            F.WriteLine("Delete A from PS_CongNoHoaDon A inner join deleted D on " & _
                        " A.SoPhieu=D.SoPhieu and A.Thang=D.Thang")
            F.WriteLine("Delete A from PS_ThanhToanHoaDon_PhaiTra A inner join deleted D on " & _
                        " (A.SoPhieuHD=D.SoPhieu and A.ThangHD=D.Thang) or " & _
                        " (A.SoPhieuTT=D.SoPhieu and A.ThangTT=D.Thang)")
            F.WriteLine("Delete A from PS_CongNoHoaDon_Phaitra A inner join deleted D on " & _
                        " A.SoPhieu=D.SoPhieu and A.Thang=D.Thang")
            ' The same either-side rule applies to the Nhap/Xuat pairs of the Ngoaite, TTDD and
            ' FIFO tables. Each of their single-reference partner tables is matched on SoPhieu and
            ' Thang only.
            F.WriteLine("Delete A from PS_NgoaiteXuat A inner join deleted D on " & _
                        " (A.SoPhieuNhap=D.SoPhieu and A.ThangNhap=D.Thang) or " & _
                        " (A.SoPhieuXuat=D.SoPhieu and A.ThangXuat=D.Thang)")
            F.WriteLine("Delete A from PS_NgoaiteNhap A inner join deleted D on " & _
                        " A.SoPhieu=D.SoPhieu and A.Thang=D.Thang")
            F.WriteLine("Delete A from PS_TTDD_VatTuXuat A inner join deleted D on " & _
                        " (A.SoPhieuNhap=D.SoPhieu and A.ThangNhap=D.Thang) or " & _
                        " (A.SoPhieuXuat=D.SoPhieu and A.ThangXuat=D.Thang)")
            F.WriteLine("Delete A from PS_TTDD_VatTuNhap A inner join deleted D on " & _
                        " A.SoPhieu=D.SoPhieu and A.Thang=D.Thang")
            F.WriteLine("Delete A from PS_FIFO_VatTuXuat A inner join deleted D on " & _
                        " (A.SoPhieuNhap=D.SoPhieu and A.ThangNhap=D.Thang) or " & _
                        " (A.SoPhieuXuat=D.SoPhieu and A.ThangXuat=D.Thang)")

            F.WriteLine("Delete A from PS_FIFO_VatTuNhap A inner join deleted D on " & _
                        " A.SoPhieu=D.SoPhieu and A.Thang=D.Thang")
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


    ''' <summary>
    ''' Applies the same closed-month check as trg_CapNhatChungTu to rows of PS_ChiTiet, wrapped in
    ''' a guard on the Dalapbaocao column.
    ''' </summary>
    Private Sub trg_CapNhatChiTiet(ByVal objDatabase As SQLDMO.Database)
        Try
            sTempFile = sTempPath & "trg_CapNhatChiTiet.sql"
            sOutPutFile = sTempPath & "trg_CapNhatChiTiet_report.txt"
            If IO.File.Exists(sTempFile) = True Then
                IO.File.Delete(sTempFile)
            End If

            Dim F As IO.StreamWriter = IO.File.CreateText(sTempFile)
            F.WriteLine("use [" & Replace(objDatabase.Name, "]", "]]") & "]")
            F.WriteLine("IF EXISTS (SELECT name FROM sysobjects WHERE name = N'trg_CapNhatChiTiet' AND type = 'TR')")
            F.WriteLine("DROP TRIGGER trg_CapNhatChiTiet")
            F.WriteLine("GO")
            F.WriteLine("CREATE TRIGGER trg_CapNhatChiTiet ON PS_ChiTiet FOR DELETE, INSERT, UPDATE ")
            F.WriteLine("AS ")
            F.WriteLine("BEGIN")
            ' A statement that sets Dalapbaocao skips the whole check. As a result, the
            ' dalapbaocao resets issued by trg_CapNhatChiTiet_AD and trg_CapNhatChungTu_AD are not
            ' themselves tested against closed months or rolled back.
            F.WriteLine("if not update(Dalapbaocao) ")
            F.WriteLine("begin")
            F.WriteLine("declare @Thang 		int")
            F.WriteLine("declare @Message 		nvarchar(100)")
            F.WriteLine("--trường hợp xóa")
            F.WriteLine("if exists(Select * from deleted)")
            F.WriteLine("begin")
            F.WriteLine("select @Thang=max(Thang) from deleted where Thang in (Select Thang from Sys_KhoaSo where KhoaSo=1)")
            F.WriteLine("if exists(Select KhoaSo from Sys_KhoaSo where Thang=@Thang and KhoaSo=1)")
            F.WriteLine("  Begin")
            F.WriteLine("  Set @Message=N'Thang ' + cast(@Thang as varchar(2)) + N' da khoa so.Vui long mo khoa so de dieu chinh du lieu'")
            F.WriteLine("RAISERROR (@Message, 16, 1)")
            F.WriteLine("ROLLBACK TRANSACTION")
            F.WriteLine("End")
            F.WriteLine("End")
            F.WriteLine("--trường hợp thêm,thay đổi")
            F.WriteLine("if exists(Select * from inserted)")
            F.WriteLine("  begin")
            ' The inserted branch reassigns @Thang. On an update, the new month is therefore
            ' tested separately from the old one found in deleted.
            F.WriteLine("select @Thang=max(Thang) from inserted where Thang in (Select Thang from Sys_KhoaSo where KhoaSo=1)")
            F.WriteLine("if exists(Select KhoaSo from Sys_KhoaSo where Thang=@Thang and KhoaSo=1)")
            F.WriteLine("Begin")
            F.WriteLine("  Set @Message=N'Thang ' + cast(@Thang as varchar(2)) + N' da khoa so.Vui long mo khoa so de dieu chinh du lieu'")
            F.WriteLine("RAISERROR (@Message, 16, 1)")
            F.WriteLine("ROLLBACK TRANSACTION")
            F.WriteLine("End")
            F.WriteLine("End")
            F.WriteLine("End")
            F.WriteLine("end")
            F.WriteLine("GO")
            F.Flush()
            F.Close()
            ThucthiSQLFile(sTempFile, objDatabase.Name)

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' After any change to PS_ChiTiet, removes the BC_TongHop rows matching the old lines by STT
    ''' and sets dalapbaocao to 0 on the new or changed lines.
    ''' </summary>
    Private Sub trg_CapNhatChiTiet_AD(ByVal objDatabase As SQLDMO.Database)
        Try
            sTempFile = sTempPath & "trg_CapNhatChiTiet_AD.sql"
            sOutPutFile = sTempPath & "trg_CapNhatChiTiet_AD_report.txt"
            If IO.File.Exists(sTempFile) = True Then
                IO.File.Delete(sTempFile)
            End If

            Dim F As IO.StreamWriter = IO.File.CreateText(sTempFile)
            F.WriteLine("use [" & Replace(objDatabase.Name, "]", "]]") & "]")
            F.WriteLine("IF EXISTS (SELECT name FROM sysobjects WHERE name = N'trg_CapNhatChiTiet_AD' AND type = 'TR')")
            F.WriteLine("DROP TRIGGER trg_CapNhatChiTiet_AD")
            F.WriteLine("GO")
            F.WriteLine("CREATE TRIGGER trg_CapNhatChiTiet_AD ON PS_ChiTiet AFTER DELETE,UPDATE,INSERT ")
            F.WriteLine("AS ")
            F.WriteLine("BEGIN")
            ' The update below sets dalapbaocao itself. If that update makes this trigger fire
            ' again, the guard ends the second run at once instead of repeating the delete and the
            ' reset.
            F.WriteLine("if not update(Dalapbaocao)")
            F.WriteLine("begin")
            ' BC_TongHop is looked up in sysobjects first, so the trigger also works in a database
            ' where that table does not exist. On an update both branches run: the old summary
            ' rows are removed and the line is flagged.
            F.WriteLine("if exists(Select * from deleted) and exists(Select name from sysobjects where name='BC_TongHop')")
            F.WriteLine("Delete from BC_TongHop where  STT in (Select STT from deleted)")
            F.WriteLine("if exists(Select * from inserted)")
            F.WriteLine("update ps_chitiet set dalapbaocao=0 where STT in (select STT from inserted)")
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

    ''' <summary>
    ''' Does the same for PS_ChungTu, but it fires only on delete and update, and it matches
    ''' BC_TongHop rows on SapXep rather than STT.
    ''' </summary>
    Private Sub trg_CapNhatChungTu_AD(ByVal objDatabase As SQLDMO.Database)
        Try
            sTempFile = sTempPath & "trg_CapNhatChungTu_AD.sql"
            sOutPutFile = sTempPath & "trg_CapNhatChungTu_AD_report.txt"
            If IO.File.Exists(sTempFile) = True Then
                IO.File.Delete(sTempFile)
            End If

            Dim F As IO.StreamWriter = IO.File.CreateText(sTempFile)
            F.WriteLine("use [" & Replace(objDatabase.Name, "]", "]]") & "]")
            F.WriteLine("IF EXISTS (SELECT name FROM sysobjects WHERE name = N'trg_CapNhatChungTu_AD' AND type = 'TR')")
            F.WriteLine("DROP TRIGGER trg_CapNhatChungTu_AD")
            F.WriteLine("GO")
            F.WriteLine("CREATE TRIGGER trg_CapNhatChungTu_AD ON PS_ChungTu AFTER DELETE,UPDATE ")
            F.WriteLine("AS ")
            F.WriteLine("BEGIN")
            ' When a statement sets Dalapbaocao on PS_ChungTu, nothing is removed from BC_TongHop
            ' and no detail line is flagged.
            F.WriteLine("if not update(Dalapbaocao)")
            F.WriteLine("begin")
            ' On an update, deleted holds the old voucher values. Summary rows are therefore
            ' removed under the old SapXep even when the update changes it.
            F.WriteLine("if exists(Select * from deleted) and exists(Select name from sysobjects where name='BC_TongHop')")
            F.WriteLine("Delete from BC_TongHop where  SapXep in (Select SapXep from deleted)")
            F.WriteLine("if exists(Select * from inserted)")
            ' Every detail line of a changed voucher, matched on Thang and SoPhieu, is flagged.
            F.WriteLine("update A set dalapbaocao=0 from ps_chiTiet A inner join inserted B on A.Thang=B.Thang and A.SoPhieu=B.SoPhieu")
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
    ''' <summary>
    ''' Keeps the debtor code, name, address and tax number copied onto PS_ChiTiet lines in step
    ''' with edits to DM_DoiTuongCongNo.
    ''' </summary>
    Private Sub trg_SuaMaDoiTuongCongno(ByVal objDatabase As SQLDMO.Database)
        Try
            sTempFile = sTempPath & "trg_SuaMaDoituongCongNo.sql"
            sOutPutFile = sTempPath & "trg_SuaMaDoituongCongNo_report.txt"
            If IO.File.Exists(sTempFile) = True Then
                IO.File.Delete(sTempFile)
            End If

            Dim F As IO.StreamWriter = IO.File.CreateText(sTempFile)
            F.WriteLine("use [" & Replace(objDatabase.Name, "]", "]]") & "]")
            F.WriteLine("IF EXISTS (SELECT name FROM sysobjects WHERE name = N'trg_SuaMaDoituongCongNo' AND type = 'TR')")
            F.WriteLine("DROP TRIGGER trg_SuaMaDoituongCongNo")
            F.WriteLine("GO")
            F.WriteLine("CREATE TRIGGER trg_SuaMaDoituongCongNo ON DM_DoiTuongCongNo FOR UPDATE ")
            F.WriteLine("AS")
            F.WriteLine("Begin")
            F.WriteLine("Declare @IDCu varchar(50)")
            F.WriteLine("Declare @ID varchar(50)")
            F.WriteLine("Declare @TenDoiTuongCongNo nvarchar(200)")
            F.WriteLine("Declare @DiaChi nvarchar(200)")
            F.WriteLine("Declare @MaSoThue varchar(200)")

            ' The old ID is read from deleted because the update may change ID itself. Detail
            ' lines are found by the old code and rewritten with the new code and details. An old
            ' and a new row can only be paired when one debtor is updated; a statement that
            ' updates several rewrites each debtor's details in the lines under its code.
            F.WriteLine("if (Select count(*) from inserted)=1")
            F.WriteLine("begin")
            F.WriteLine("Select @IDCu=ID from deleted ")
            F.WriteLine("Select @ID=ID,@TenDoiTuongCongNo=TenDoiTuongCongNo,@DiaChi=DiaChi,@MaSoThue=MaSoThue from inserted ")
            F.WriteLine("Update PS_ChiTiet set DoiTuongCongnoID_ChiTiet=@ID,TenDoiTuongCongNo_ChiTiet=@TenDoiTuongCongNo,DiaChi_ChiTiet=@DiaChi,MaSoThue_ChiTiet=@MaSoThue where DoiTuongcongNoID_Chitiet=@IDCu")
            F.WriteLine("end")
            F.WriteLine("else")
            ' This branch leaves DoiTuongCongnoID_ChiTiet unchanged and joins on the new ID, so
            ' lines still under a changed old ID are not matched. It also runs when the update
            ' touched no rows, and then the join finds nothing.
            F.WriteLine("Update A set TenDoiTuongCongNo_ChiTiet=B.TenDoiTuongCongNo,DiaChi_ChiTiet=B.DiaChi,MaSoThue_ChiTiet=B.MaSoThue from PS_ChiTiet A inner join inserted B on A.DoiTuongcongNoID_Chitiet=B.ID")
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
