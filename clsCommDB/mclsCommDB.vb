''' <summary>
''' Common database helpers shared by the programs. Only the error log is used here.
''' </summary>
Public Class mclsCommDB

    Public Sub psbログ出力ERR(ByVal strPGMID As String, ByVal strSQL As String, ByVal ex As Exception)
        '機能      :エラーログ出力（実行フォルダの ERR.log に１行追記）
        '引数      :プログラムＩＤ、SQL文、例外（Nothing 可）
        '戻り値    :なし

        Dim strLine As String
        strLine = Now.ToString("yyyy/MM/dd HH:mm:ss") & vbTab & strPGMID & vbTab & strSQL
        If ex IsNot Nothing Then strLine = strLine & vbTab & ex.Message
        IO.File.AppendAllText(IO.Path.Combine(AppContext.BaseDirectory, "ERR.log"), strLine & Environment.NewLine)
    End Sub

End Class
