''' <summary>
''' Creates PS_NhacViec, which holds subject, content, start and end dates and status per entry,
''' then adds a UserID column; failing statements are skipped, so the routine can run again.
''' </summary>
Module QuanLyNhacViec
    Public Sub ThuTuc_QuanLyNhacViec(ByVal objDatabase As SQLDMO.Database)
        CauTrucBang_QuanLyNhacViec(objDatabase)
    End Sub
    Private Sub CauTrucBang_QuanLyNhacViec(ByVal objDatabase As SQLDMO.Database)
        On Error Resume Next
        objDatabase.ExecuteImmediate("Create Table PS_NhacViec( ID integer identity constraint PK_PS_NhacViec primary key ,Thang integer,ChuDe nvarchar(255),NoiDung nvarchar(500),NgayBatDau smalldatetime,NgayHetHan smalldatetime,TinhTrang nvarchar(50)) on [Primary]", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("go", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        objDatabase.ExecuteImmediate("Alter Table PS_NhacViec Add UserID varchar(20)", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
        ' Rows from before the UserID column existed hold null; this gives them 'Admin', and later
        ' runs touch only rows still null.
        objDatabase.ExecuteImmediate("Update PS_NhacViec set UserID='Admin' where UserID is null", SQLDMO.SQLDMO_EXEC_TYPE.SQLDMOExec_ContinueOnError)
    End Sub
End Module
