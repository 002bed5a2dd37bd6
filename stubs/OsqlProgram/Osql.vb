' Stand-in for SQL Server's osql command-line tool, which can't be had here; the launcher script
' stubs/osql runs it. It reads -S, -U, -P, -d, -i and -o (the output file may also come as -oFILE),
' sends the input file's text to that database on that server through the SQLDMO stand-in and
' writes what it ran to the output file. When the server, the database or the input file is
' missing, it writes the error there instead and exits with 1.
Imports System.IO

Module Osql
    Function Main(ByVal arrThamSo() As String) As Integer
        Dim dicThamSo As New Dictionary(Of String, String)
        Dim i As Integer = 0
        Do While i < arrThamSo.Length
            Dim sThamSo As String = arrThamSo(i)
            If sThamSo.Length > 2 Then
                dicThamSo(sThamSo.Substring(0, 2)) = sThamSo.Substring(2)
            ElseIf i + 1 < arrThamSo.Length Then
                dicThamSo(sThamSo) = arrThamSo(i + 1)
                i += 1
            End If
            i += 1
        Loop

        Dim sBaoCao As String
        Dim iKetQua As Integer = 0
        Try
            Dim objServer As New SQLDMO.SQLServer
            objServer.Connect(LayThamSo(dicThamSo, "-S"), LayThamSo(dicThamSo, "-U"), LayThamSo(dicThamSo, "-P"))
            Dim objDatabase As SQLDMO.Database = objServer.Databases.Item(LayThamSo(dicThamSo, "-d"))
            Dim sLenh As String = File.ReadAllText(LayThamSo(dicThamSo, "-i"))
            objDatabase.ExecuteImmediate(sLenh)
            sBaoCao = sLenh
        Catch ex As Exception
            sBaoCao = "osql: " & ex.Message & Environment.NewLine
            iKetQua = 1
        End Try
        If dicThamSo.ContainsKey("-o") Then
            File.WriteAllText(dicThamSo("-o"), sBaoCao)
        Else
            Console.Write(sBaoCao)
        End If
        Return iKetQua
    End Function

    Private Function LayThamSo(ByVal dicThamSo As Dictionary(Of String, String), ByVal sKhoa As String) As String
        If dicThamSo.ContainsKey(sKhoa) Then Return dicThamSo(sKhoa)
        Return ""
    End Function
End Module
