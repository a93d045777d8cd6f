''' <summary>
''' Rebuilds the ZAIDY rows for one company, store and location held in the public fields, which the
''' caller must set, with mcnnMate open, before calling FncZAIDY_SET_Main. It deletes the existing
''' rows, then fills an in-memory table keyed by store code from three queries in turn: store codes
''' from TENPO, then the latest TANRI inventory date before mintSDate, then the latest before
''' mintEDate. Every step passes its SQL through the shared mstrSQL field and loads results into the
''' shared mdtbZAIDY table. It then inserts one ZAIDY row per table row, and each write commits in
''' its own transaction.
''' </summary>
Public Class mclsZAIDY

    ''
    ''   起動時共通設定
    ''
    '' *****  メイン処理スタート  *****

    Public mcnnMate As New System.Data.OracleClient.OracleConnection
    Public mtrnOracle As System.Data.OracleClient.OracleTransaction
    Public mobjcommDB As New clsCommDB.mclsCommDB  'ZAIKOテーブル更新用クラス
    Public mintKAISYA As Integer                    '会社
    Public mintTENPO As Integer                     '店舗
    Public mintTNMTNO As Integer                   '場所
    ''' <summary>
    ''' Exclusive upper bound: only TANRI dates below this value count toward SDATE.
    ''' </summary>
    Public mintSDate As Integer                     '期間日付１
    ''' <summary>
    ''' Exclusive upper bound: only TANRI dates below this value count toward EDATE.
    ''' </summary>
    Public mintEDate As Integer                     '期間日付2
    Private mcmdMate As New System.Data.OracleClient.OracleCommand

    Private drdMate As System.Data.OracleClient.OracleDataReader
    ''' <summary>
    ''' Each builder method fills this text and the Exec method called right after it runs it, so
    ''' nothing may change it between those two calls; the error log also receives it.
    ''' </summary>
    Private mstrSQL As String
    Private mstrPGMID As String = "clsZAIDY"   'プログラムＩＤ

    Private mdtbZAIDY As DataTable       '在庫データテーブル
    ''' <summary>
    ''' Row count taken after all three loads; the insert loop runs exactly this many times.
    ''' </summary>
    Private mintMAX_CO As Int32         '在庫テーブルの行数

    Public Function FncZAIDY_SET_Main() As Boolean
        '機能      :在庫データのコマンド設定メイン
        '引数      :なし
        '戻り値    :True=正常終了、False=異常終了

        mdtbZAIDY = New DataTable
        mdtbZAIDY.Clear()
        ' The delete commits on its own before any read, so a later failure leaves this location's
        ' ZAIDY rows removed and at most partly reinserted.
        FncZAIDY_SET_Main = FncZAIDY_Delete()
        '区分テーブルのスキーマ定義
        Dim cols(0) As DataColumn
        cols(0) = mdtbZAIDY.Columns.Add("TTENPO", GetType(Int64))
        mdtbZAIDY.Columns.Item("TTENPO").DefaultValue = 0
        ' With TTENPO as primary key, each later Load merges its date into the existing row for
        ' the same store code instead of adding a duplicate; a code not yet present becomes a new
        ' row.
        mdtbZAIDY.PrimaryKey = cols
        mdtbZAIDY.Columns.Add("SDATE", GetType(Int64))
        ' The default 0 remains in SDATE or EDATE for a store with no qualifying TANRI row,
        ' because that query returns no row for it.
        mdtbZAIDY.Columns.Item("SDATE").DefaultValue = 0
        mdtbZAIDY.Columns.Add("EDATE", GetType(Int64))
        mdtbZAIDY.Columns.Item("EDATE").DefaultValue = 0

        If FncZAIDY_SET_Main = True Then
            '店舗一覧を取得
            FncZAIDY_SET_Main = FncTENPO_All()
            If FncZAIDY_SET_Main = True Then
                FncZAIDY_SET_Main = FncTANRI_SDate_get()
                If FncZAIDY_SET_Main = True Then
                    FncZAIDY_SET_Main = FncTANRI_EDate_get()
                    If FncZAIDY_SET_Main = True Then
                        '在庫テーブルの行数を取得
                        mintMAX_CO = mdtbZAIDY.Rows.Count
                        '棚卸データのコマンドを取得
                        FncZAIDY_SET_Main = FncZAIDY_Insert_Main()
                    End If
                End If
            End If
        End If
        ' Disposing here limits the table to a single call; each call begins with a new one.
        mdtbZAIDY.Dispose()
    End Function

    Private Function FncZAIDY_Delete() As Boolean
        '機能      :在庫データの削除
        '引数      :なし
        '戻り値    :True=正常終了、False=異常終了

        ' DELETE文　*****
        mstrSQL = ""
        mstrSQL = mstrSQL & " DELETE FROM  ZAIDY "
        mstrSQL = mstrSQL & "   WHERE  KAISYA = " & mintKAISYA
        mstrSQL = mstrSQL & "     AND  TENPO  = " & mintTENPO
        mstrSQL = mstrSQL & "     AND  TNMTNO = " & mintTNMTNO
        FncZAIDY_Delete = fncsql_write_Exec()
    End Function

    Private Function FncTENPO_All() As Boolean
        '機能　　:SQL文を実行して、DataTableを取得する
        '引数　　:なし
        '戻り値　:True=正常終了、False=異常終了

        mstrSQL = ""
        mstrSQL = mstrSQL & " SELECT  NVL(CD,0) AS TTENPO  "
        mstrSQL = mstrSQL & "   FROM  TENPO  WHERE  KAISYA = " & mintKAISYA
        ' GROUP BY CD yields one row per store code, matching the primary key.
        mstrSQL = mstrSQL & "  GROUP BY CD "
        FncTENPO_All = fncSQL_DataTable_EXEC()
    End Function

    Private Function FncTANRI_SDate_get() As Boolean
        '機能　　:SQL文を実行して、DataTableを取得する
        '引数　　:なし
        '戻り値　:True=正常終了、False=異常終了

        mstrSQL = ""
        ' For each store code, this keeps the newest TAN_DATE strictly below mintSDate among rows
        ' with DELDATE 0: dates 100, 200 and 300 with mintSDate 250 give SDATE 200, and with
        ' mintEDate 400 the next query gives EDATE 300.
        mstrSQL = mstrSQL & " SELECT  NVL(CD,0) AS TTENPO  ,MAX(NVL(TAN_DATE,0)) AS SDATE "
        mstrSQL = mstrSQL & "   FROM  TANRI  WHERE  DELDATE = 0 "
        mstrSQL = mstrSQL & "    AND  KAISYA = " & mintKAISYA
        mstrSQL = mstrSQL & "    AND  TAN_DATE < " & mintSDate
        mstrSQL = mstrSQL & "  GROUP BY CD "
        FncTANRI_SDate_get = fncSQL_DataTable_EXEC()
    End Function

    Private Function FncTANRI_EDate_get() As Boolean
        '機能　　:SQL文を実行して、DataTableを取得する
        '引数　　:なし
        '戻り値　:True=正常終了、False=異常終了

        mstrSQL = ""
        mstrSQL = mstrSQL & " SELECT  NVL(CD,0) AS TTENPO  ,MAX(NVL(TAN_DATE,0)) AS EDATE "
        mstrSQL = mstrSQL & "   FROM  TANRI  WHERE  DELDATE = 0 "
        mstrSQL = mstrSQL & "    AND  KAISYA = " & mintKAISYA
        mstrSQL = mstrSQL & "    AND  TAN_DATE < " & mintEDate
        mstrSQL = mstrSQL & "  GROUP BY CD "
        FncTANRI_EDate_get = fncSQL_DataTable_EXEC()
    End Function

    Private Function FncZAIDY_Insert_Main() As Boolean
        '機能      :棚卸データのコマンド取得メイン
        '引数      :なし
        '戻り値    :True=正常終了、False=異常終

        Dim intI As Integer

        FncZAIDY_Insert_Main = True
        For intI = 0 To mintMAX_CO - 1
            'データテーブルの行を在庫データテーブルに作成
            subZAIDY_SQL_Insert(intI)
            ' Each insert commits separately; on the first failure the loop stops, and the earlier
            ' inserts stay committed.
            FncZAIDY_Insert_Main = fncsql_write_Exec()   'SQL実行
            If FncZAIDY_Insert_Main = False Then Exit For
        Next
    End Function

    Private Sub subZAIDY_SQL_Insert(ByVal intI As Integer)
        '機能        :棚卸データのレコードセット
        '引数        :在庫テーブルデータテーブル行数
        '戻り値      :なし

        'INSERT文　*****
        ' ***** 検索結果のレコードセットを行う *****
        ' ***** カラム名指定 *****
        Dim intTENPO As Integer
        Dim intSDATE As Integer
        Dim intEDATE As Integer
        Dim drwIns As DataRow

        '棚卸データテーブル
        drwIns = mdtbZAIDY.Rows(intI)
        ' CInt narrows the Int64 columns; a value outside the Integer range throws here, outside
        ' any Try, and the exception reaches the caller of FncZAIDY_SET_Main.
        intTENPO = CInt(drwIns.Item("TTENPO"))
        intSDATE = CInt(drwIns.Item("SDATE"))
        intEDATE = CInt(drwIns.Item("EDATE"))

        '在庫データテーブルに１データセット
        mstrSQL = ""
        mstrSQL = mstrSQL & " INSERT INTO  ZAIDY  ( "
        mstrSQL = mstrSQL & " KAISYA ,TENPO , TNMTNO ,TTENPO ,STDATE , ETDATE ) VALUES ( "
        mstrSQL = mstrSQL & "  " & mintKAISYA
        mstrSQL = mstrSQL & " ," & mintTENPO
        mstrSQL = mstrSQL & " ," & mintTNMTNO
        mstrSQL = mstrSQL & " ," & intTENPO
        mstrSQL = mstrSQL & " ," & intSDATE
        mstrSQL = mstrSQL & " ," & intEDATE
        mstrSQL = mstrSQL & " ) "
    End Sub

    Public Function fncSQL_DataTable_EXEC() As Boolean
        '機能　　:SQL文を実行して、DataTableを取得する
        '引数　　:なし
        '戻り値　:True=正常終了、False=異常終了

        Dim drdTENPO As System.Data.OracleClient.OracleDataReader = Nothing

        Try
            With mcmdMate
                .CommandText = mstrSQL
                .Connection = mcnnMate
            End With

            drdTENPO = mcmdMate.ExecuteReader()
            ' With a primary key defined, Load matches incoming rows to existing rows by TTENPO
            ' rather than appending every row.
            mdtbZAIDY.Load(drdTENPO, LoadOption.PreserveChanges)

            fncSQL_DataTable_EXEC = True
            drdTENPO.Close()
        Catch ex As Exception
            'エラーログ出力
            Call mobjcommDB.psbログ出力ERR(mstrPGMID, mstrSQL, Nothing)
            fncSQL_DataTable_EXEC = False
        End Try
    End Function

    Private Function fncsql_write_Exec() As Boolean

        ' The transaction starts outside the Try, so a connection that cannot begin one throws to
        ' the caller instead of returning False.
        mtrnOracle = mcnnMate.BeginTransaction()
        Try
            With mcmdMate
                .CommandType = CommandType.Text
                .CommandText = mstrSQL
                .Connection = mcnnMate
            End With
            mcmdMate.Transaction = mtrnOracle
            mcmdMate.ExecuteNonQuery()
            mtrnOracle.Commit()     'ORACLE
            fncsql_write_Exec = True

        Catch exp As Exception
            ' Rollback undoes only this one statement, because each call opens its own
            ' transaction.
            mtrnOracle.Rollback()
            Call mobjcommDB.psbログ出力ERR(mstrPGMID, mstrSQL, Nothing)
            fncsql_write_Exec = False
        End Try
    End Function

End Class
