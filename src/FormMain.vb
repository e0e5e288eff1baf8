' Prints rental price notices or a customer summary from a Firebird database, choosing between
' them by the global PrintMode ("1" for one notice per customer, "2" for a one-line-per-customer
' list). Load opens the connection, builds the SQL text and creates the matching commands; Shown
' then runs the print routine, which fills a VBReport Xlsx template and shows it in a PPLib
' preview window. Both routines read rows sorted so that each customer's rows are contiguous, and
' they detect a new customer by a change of RIYOUSYA_ID. For each notice, SetKaigoFutan uses a
' reused parameterized command to look up the newest care-insurance ratio. FormClosing sets a flag
' that the notice loop checks between customers.
Imports System.Text
Imports System.IO
Imports FirebirdSql
Imports FirebirdSql.Data
Imports FirebirdSql.Data.FirebirdClient
Imports PPLib

Public Class FormMain

    '共有フィールド
    Dim con As FbConnection
    ''' <summary>
    ''' Created in Load only when PrintMode is "1" and executed once by SyouhizeiExcelPrint; it
    ''' stays Nothing in mode "2".
    ''' </summary>
    Dim cmdPrint As FbCommand
    ''' <summary>
    ''' Created in Load only in mode "1" and executed once per customer by SetKaigoFutan, which
    ''' changes only the parameter value.
    ''' </summary>
    Dim cmdKaigo As FbCommand
    ''' <summary>
    ''' Created in Load only in mode "2" and executed by SyouhizeiList.
    ''' </summary>
    Dim cmdList As FbCommand

    ''' <summary>
    ''' These builders hold the SQL text between the builder methods and Load; Load copies each one
    ''' into its command's CommandText right after it is built.
    ''' </summary>
    Dim SQLPrint As New StringBuilder
    Dim SQLKaigoHoken As New StringBuilder
    Dim SQLIkouDenpyo As New StringBuilder

    ''' <summary>
    ''' Set by FormClosing. SyouhizeiExcelPrint checks it before each customer, so closing the form
    ''' during a long print stops the loop at the next customer.
    ''' </summary>
    Dim FormButtonClose As Boolean = False


    Private Sub FormMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        FormButtonClose = False

        ' This text stays on screen until SyouhizeiExcelPrint replaces it with the progress of
        ' each customer.
        lblMessage.Text = "印刷の準備中です..."

        '接続文字列を作る
        ConnectString()
        'データベースへ接続（プールから）
        Try
            ' ConnectString has already assigned con before this call, so Shown can still read
            ' con.State when Open throws here.
            con.Open()
        Catch ex As Exception
            MessageBox.Show(Me, "データベースの接続に失敗しました。" & vbCrLf & _
                            ex.Message, _
                            "データベース接続", _
                            MessageBoxButtons.OK, _
                            MessageBoxIcon.Error)
            ' Leaving here means no command is created. Shown sees the closed connection and
            ' closes the form.
            Exit Sub
        End Try

        ' Any PrintMode other than "1" or "2" creates no command. Shown then prints nothing and
        ' leaves the form open.
        If PrintMode = "1" Then
            CreatePrintSQL()
            '印刷用のコマンドをせいせい
            Try
                cmdPrint = con.CreateCommand()
                cmdPrint.CommandText = SQLPrint.ToString
            Catch ex As Exception
                MessageBox.Show(Me, "コマンドに失敗しました。" & vbCrLf & _
                            ex.Message, _
                            "コマンド", _
                            MessageBoxButtons.OK, _
                            MessageBoxIcon.Error)
            End Try

            ' The care-insurance command goes on the same open connection as cmdPrint.
            ' SetKaigoFutan runs it while the cmdPrint reader is still open.
            CreateKaigoHoken()
            '介護保険用のコマンドをせいせい
            Try
                cmdKaigo = con.CreateCommand()
                cmdKaigo.CommandText = SQLKaigoHoken.ToString
                ' The parameter is added once here. SetKaigoFutan only changes its value for each
                ' customer and reuses the command.
                cmdKaigo.Parameters.Add("@RIYOUSYA_ID", FbDbType.Integer)
            Catch ex As Exception
                MessageBox.Show(Me, "コマンドに失敗しました。" & vbCrLf & _
                            ex.Message, _
                            "コマンド", _
                            MessageBoxButtons.OK, _
                            MessageBoxIcon.Error)
            End Try
        ElseIf PrintMode = "2" Then
            '一覧印刷
            IkouDenpyoSQL()
            '一覧印刷用コマンドの作成
            Try
                cmdList = con.CreateCommand()
                cmdList.CommandText = SQLIkouDenpyo.ToString
            Catch ex As Exception
                MessageBox.Show(Me, "コマンドに失敗しました。" & vbCrLf & _
                            ex.Message, _
                            "コマンド", _
                            MessageBoxButtons.OK, _
                            MessageBoxIcon.Error)
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Only builds the FbConnection from the FirebirdFile path, with a fixed local server, port and
    ''' credentials; Load opens it.
    ''' </summary>
    Private Sub ConnectString()

        Dim sqlConn As New StringBuilder
        sqlConn.Append("DataSource=localhost;")
        sqlConn.Append("Database=" & FirebirdFile & ";")
        sqlConn.Append("User=SYSDBA;")
        sqlConn.Append("Password=masterkey;")
        sqlConn.Append("Port=3050;")
        con = New FbConnection(sqlConn.ToString)

    End Sub


    ''' <summary>
    ''' Builds one row per current contract detail, joined with the customer, item, maker and staff
    ''' names that the notice needs.
    ''' </summary>
    Private Sub CreatePrintSQL()

        ' Clearing the builder first means that calling this again replaces the SQL instead of
        ' appending a second copy.
        SQLPrint.Length = 0
        SQLPrint.AppendLine("SELECT")
        SQLPrint.AppendLine("  R_KEIYAKU.KEIYAKU_ID,")
        SQLPrint.AppendLine("  R_KEIYAKU.KEIYAKU_CODE,")
        SQLPrint.AppendLine("  R_KEIYAKU.DEALER_ID,")
        SQLPrint.AppendLine("  R_KEIYAKU.RIYOUSYA_ID,")
        SQLPrint.AppendLine("  R_KEIYAKU.TANTOU_CODE,")
        SQLPrint.AppendLine("  R_KEIYAKU.DENPYO_DATE,")
        SQLPrint.AppendLine("  R_KEIYAKU.START_DATE,")
        SQLPrint.AppendLine("  R_KEIYAKU.SEIKYU_DATE,")
        SQLPrint.AppendLine("  R_KEIYAKU.HIKAZEI_YEN,")
        SQLPrint.AppendLine("  R_KEIYAKU.KAZEI_YEN,")
        SQLPrint.AppendLine("  R_KEIYAKU.SYOUHIZEI_YEN,")
        SQLPrint.AppendLine("  R_KEIYAKU.GOUKEI_YEN,")
        SQLPrint.AppendLine("  R_KEIYAKU.BIKOU,")

        ' The subquery matches the outer contract row by its own KEIYAKU_ID, so NEW_KEIYAKU counts
        ' only that row: 1 when its KEIYAKU_CODE starts with 191001, otherwise 0.
        SQLPrint.AppendLine("  (")
        SQLPrint.AppendLine("    SELECT")
        SQLPrint.AppendLine("      COUNT(T1.KEIYAKU_CODE)")
        SQLPrint.AppendLine("    FROM")
        SQLPrint.AppendLine("      R_KEIYAKU AS T1")
        SQLPrint.AppendLine("    WHERE")
        SQLPrint.AppendLine("      T1.RIYOUSYA_ID = R_KEIYAKU.RIYOUSYA_ID")
        SQLPrint.AppendLine("      AND T1.KEIYAKU_ID = R_KEIYAKU.KEIYAKU_ID")
        SQLPrint.AppendLine("      AND LEFT(T1.KEIYAKU_CODE, 6) = 191001")
        SQLPrint.AppendLine("  ) AS NEW_KEIYAKU,")

        ' Sums SUBTOTAL_PRICE over the customer's W_ tables where the history type is 1 or 4. The
        ' sum depends only on RIYOUSYA_ID, so every row of a customer carries the same value, and
        ' it is NULL when nothing matches.
        SQLPrint.AppendLine("(")
        SQLPrint.AppendLine("  SELECT")
        SQLPrint.AppendLine("    SUM(W_KEIYAKU_MEISAI.SUBTOTAL_PRICE)")
        SQLPrint.AppendLine("  FROM")
        SQLPrint.AppendLine("    W_KEIYAKU")
        SQLPrint.AppendLine("    LEFT OUTER JOIN W_KEIYAKU_MEISAI ON (W_KEIYAKU.KEIYAKU_ID = W_KEIYAKU_MEISAI.KEIYAKU_ID)")
        SQLPrint.AppendLine("    LEFT OUTER JOIN W_KEIYAKU_HISTORY ON (W_KEIYAKU.KEIYAKU_ID = W_KEIYAKU_HISTORY.KEIYAKU_ID AND W_KEIYAKU_MEISAI.KEIYAKU_MEISAI_ID = W_KEIYAKU_HISTORY.KEIYAKU_MEISAI_ID)")
        SQLPrint.AppendLine("  WHERE")
        SQLPrint.AppendLine("    W_KEIYAKU.RIYOUSYA_ID = R_KEIYAKU.RIYOUSYA_ID")
        SQLPrint.AppendLine("    AND (W_KEIYAKU_HISTORY.KEIYAKU_TYPE=1 OR W_KEIYAKU_HISTORY.KEIYAKU_TYPE=4)")
        SQLPrint.AppendLine(") AS OLD_KEIYAKU_PRICE,")

        ' Same as OLD_KEIYAKU_PRICE, but for history type 3. SyouhizeiList tests both columns for
        ' DBNull before writing them.
        SQLPrint.AppendLine("(")
        SQLPrint.AppendLine("  SELECT")
        SQLPrint.AppendLine("    SUM(W_KEIYAKU_MEISAI.SUBTOTAL_PRICE)")
        SQLPrint.AppendLine("  FROM")
        SQLPrint.AppendLine("    W_KEIYAKU")
        SQLPrint.AppendLine("    LEFT OUTER JOIN W_KEIYAKU_MEISAI ON (W_KEIYAKU.KEIYAKU_ID = W_KEIYAKU_MEISAI.KEIYAKU_ID)")
        SQLPrint.AppendLine("    LEFT OUTER JOIN W_KEIYAKU_HISTORY ON (W_KEIYAKU.KEIYAKU_ID = W_KEIYAKU_HISTORY.KEIYAKU_ID AND W_KEIYAKU_MEISAI.KEIYAKU_MEISAI_ID = W_KEIYAKU_HISTORY.KEIYAKU_MEISAI_ID)")
        SQLPrint.AppendLine("  WHERE")
        SQLPrint.AppendLine("    W_KEIYAKU.RIYOUSYA_ID = R_KEIYAKU.RIYOUSYA_ID")
        SQLPrint.AppendLine("    AND (W_KEIYAKU_HISTORY.KEIYAKU_TYPE=3)")
        SQLPrint.AppendLine(") AS OLD_STOP_PRICE,")

        SQLPrint.AppendLine("  R_KEIYAKU_MEISAI.ROW_NO,")
        SQLPrint.AppendLine("  R_KEIYAKU_MEISAI.KEIYAKU_MEISAI_ID,")
        SQLPrint.AppendLine("  R_KEIYAKU_MEISAI.ITEM_ID,")
        SQLPrint.AppendLine("  R_KEIYAKU_MEISAI.SERVICE_CODE,")
        SQLPrint.AppendLine("  R_KEIYAKU_MEISAI.SERVICE_POINT,")
        SQLPrint.AppendLine("  R_KEIYAKU_MEISAI.UNIT_NAME,")
        SQLPrint.AppendLine("  R_KEIYAKU_MEISAI.ZEI_KUBUN,")
        SQLPrint.AppendLine("  R_KEIYAKU_MEISAI.RENTAL_PRICE,")
        SQLPrint.AppendLine("  R_KEIYAKU_MEISAI.VOLUME,")
        SQLPrint.AppendLine("  R_KEIYAKU_MEISAI.SUBTOTAL_PRICE,")
        SQLPrint.AppendLine("  R_KEIYAKU_MEISAI.MADE_CODE,")
        SQLPrint.AppendLine("  R_KEIYAKU_MEISAI.MARUME_KUBUN,")
        SQLPrint.AppendLine("  R_KEIYAKU_HISTORY.KEIYAKU_DATE,")
        SQLPrint.AppendLine("  R_KEIYAKU_HISTORY.KEIYAKU_TYPE,")
        SQLPrint.AppendLine("  M_RIYOUSYA.SEI,")
        SQLPrint.AppendLine("  M_RIYOUSYA.MEI,")
        SQLPrint.AppendLine("  M_RIYOUSYA.KANA_SEI,")
        SQLPrint.AppendLine("  M_RIYOUSYA.KANA_MEI,")
        SQLPrint.AppendLine("  M_RIYOUSYA.SEX,")
        SQLPrint.AppendLine("  M_RIYOUSYA.POST_NO,")
        SQLPrint.AppendLine("  M_RIYOUSYA.ADDR1,")
        SQLPrint.AppendLine("  M_RIYOUSYA.ADDR2,")
        SQLPrint.AppendLine("  M_ITEM.ITEM_CODE,")
        SQLPrint.AppendLine("  M_ITEM.ITEM_NAME,")
        SQLPrint.AppendLine("  M_MAKER.MAKER_NAME,")
        SQLPrint.AppendLine("  M_TANTOU.TANTOU_NAME")
        SQLPrint.AppendLine("FROM")
        SQLPrint.AppendLine("  R_KEIYAKU")
        ' The history join comes before the detail join because the detail row is matched on the
        ' history row's KEIYAKU_MEISAI_ID. A contract yields one row per history entry that points
        ' to a detail row.
        SQLPrint.AppendLine("  LEFT OUTER JOIN R_KEIYAKU_HISTORY ON R_KEIYAKU.KEIYAKU_ID = R_KEIYAKU_HISTORY.KEIYAKU_ID")
        SQLPrint.AppendLine("  LEFT OUTER JOIN R_KEIYAKU_MEISAI ON R_KEIYAKU.KEIYAKU_ID = R_KEIYAKU_MEISAI.KEIYAKU_ID AND R_KEIYAKU_HISTORY.KEIYAKU_MEISAI_ID = R_KEIYAKU_MEISAI.KEIYAKU_MEISAI_ID")
        SQLPrint.AppendLine("  LEFT OUTER JOIN M_RIYOUSYA ON R_KEIYAKU.RIYOUSYA_ID = M_RIYOUSYA.RIYOUSYA_ID")
        SQLPrint.AppendLine("  LEFT OUTER JOIN M_ITEM ON R_KEIYAKU_MEISAI.ITEM_ID = M_ITEM.ITEM_ID")
        SQLPrint.AppendLine("  LEFT OUTER JOIN M_MAKER ON M_ITEM.MAKER_ID = M_MAKER.MAKER_ID")
        SQLPrint.AppendLine("  LEFT OUTER JOIN M_TANTOU ON R_KEIYAKU.TANTOU_CODE = M_TANTOU.TANTOU_CODE")
        SQLPrint.AppendLine("WHERE")
        ' Discards contracts whose history has no matching detail row. Only rows with END_DATE
        ' exactly 99999999 and one of the three TKeiyakuKubun values are kept. The readers' Select
        ' Case relies on that same set.
        SQLPrint.AppendLine("  NOT R_KEIYAKU_MEISAI.KEIYAKU_MEISAI_ID IS NULL")
        SQLPrint.AppendLine("  AND R_KEIYAKU_HISTORY.END_DATE=99999999")
        SQLPrint.AppendLine("  AND (R_KEIYAKU_HISTORY.KEIYAKU_TYPE=" & CInt(TKeiyakuKubun.kkKeiyaku).ToString)
        SQLPrint.AppendLine("    OR R_KEIYAKU_HISTORY.KEIYAKU_TYPE=" & CInt(TKeiyakuKubun.kkRestart).ToString)
        SQLPrint.AppendLine("    OR R_KEIYAKU_HISTORY.KEIYAKU_TYPE=" & CInt(TKeiyakuKubun.kkStop).ToString)
        SQLPrint.AppendLine("      )")

        ' RIYOUSYA_ID follows the kana columns so that two customers with identical kana names
        ' still form separate contiguous blocks. Both readers depend on this when they compare
        ' each row's RIYOUSYA_ID with the previous one.
        SQLPrint.AppendLine("ORDER BY")
        SQLPrint.AppendLine("  M_RIYOUSYA.KANA_SEI,")
        SQLPrint.AppendLine("  M_RIYOUSYA.KANA_MEI,")
        SQLPrint.AppendLine("  R_KEIYAKU.RIYOUSYA_ID,")
        SQLPrint.AppendLine("  R_KEIYAKU.KEIYAKU_ID,")
        SQLPrint.AppendLine("  R_KEIYAKU_MEISAI.ROW_NO")

    End Sub


    Private Sub CreateKaigoHoken()
        SQLKaigoHoken.Length = 0
        ' FIRST 1 with KAIGO_START DESC returns only the history row that starts latest for the
        ' customer, or no row at all.
        SQLKaigoHoken.AppendLine("SELECT FIRST 1")
        SQLKaigoHoken.AppendLine("  *")
        SQLKaigoHoken.AppendLine("FROM")
        SQLKaigoHoken.AppendLine("  R_KAIGO_HISTORY")
        SQLKaigoHoken.AppendLine("WHERE")
        SQLKaigoHoken.AppendLine("  RIYOUSYA_ID = @RIYOUSYA_ID")
        SQLKaigoHoken.AppendLine("ORDER BY")
        SQLKaigoHoken.AppendLine("  KAIGO_START DESC")
    End Sub

    ''' <summary>
    ''' The print work runs from Shown rather than Load, so the form and its message are already
    ''' visible before the blocking report generation starts.
    ''' </summary>
    Private Sub FormMain_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Shown

        ' Pumps pending messages so that the form and lblMessage are painted before the long
        ' synchronous print begins.
        Application.DoEvents()

        ' Load has shown the connection failure and created no command, so there is nothing to print.
        If con.State <> ConnectionState.Open Then
            Me.Close()
            Exit Sub
        End If

        ' Both routines close the form themselves once the preview window is dismissed.
        If PrintMode = "1" Then
            SyouhizeiExcelPrint(0, 0)
        ElseIf PrintMode = "2" Then
            SyouhizeiList()
        End If

    End Sub


    ''' <summary>
    ''' Streams cmdPrint's rows and gives each customer a page group of the "新価格案内" sheet. Every
    ''' page repeats the header and holds up to 12 detail lines. When a customer's rows end,
    ''' SetKaigoFutan writes the co-payment onto the page that is still open. The printMode and
    ''' rentalChange arguments are not read.
    ''' </summary>
    Private Sub SyouhizeiExcelPrint(ByVal printMode As Integer, ByVal rentalChange As Integer)

        '表示する明細行の初期値
        Dim iMeisaiRow As Integer = 0
        Dim dr As FbDataReader
        ' -1 means no row has been read yet. The first pass of the outer loop reads the first row
        ' only when this is negative. Afterwards it holds the customer whose rows are being
        ' written.
        Dim iDrRiyousyaID As Integer = -1
        ' Set when Read returns False after the last detail row. This is what ends the outer loop,
        ' because the HasRows test at its top is never what stops it once rows exist.
        Dim bNextLoop As Boolean = False
        ' Always 0 when passed to SetKaigoFutan, which replaces the value with the looked-up ratio
        ' before using it.
        Dim iYoshikiID As Integer
        Dim keiyakuSum As Integer

        Dim XlsxReport1 As New AdvanceSoftware.VBReport7.Xlsx.XlsxReport()
        XlsxReport1.ExcelMode = False
        XlsxReport1.FileName = ExcelFile
        Dim Viewer As New PPLib.frmPreview
        Viewer.WindowState = FormWindowState.Maximized
        Viewer.ViewerControl1.Clear()

        XlsxReport1.Report.Start()
        XlsxReport1.Report.File()

        ' The reader is opened outside the Try, but the Finally below closes it on every exit from
        ' the Try, including the Exit Sub taken when the form closes.
        dr = cmdPrint.ExecuteReader

        Try
            Me.Cursor = Cursors.WaitCursor
            Dim iCounterCount As Integer = 0
            XlsxReport1.Page.Start("新価格案内", "1")


            ' An empty result skips the loop entirely and only the initial page is ended.
            ' Otherwise every pass starts with the current row positioned on the first row of a
            ' customer.
            Do While dr.HasRows
                ' Exit Sub still runs the Finally below, which closes the reader and restores the
                ' cursor, but it skips the preview and Me.Close.
                If FormButtonClose Then
                    Exit Sub
                End If

                Try
                    'レポートの開始
                    If iDrRiyousyaID < 0 Then
                        ' This Read is done only once. Later passes reuse the row that stopped the
                        ' inner loop, which is already the next customer's first row.
                        dr.Read()
                        iDrRiyousyaID = CInt(dr("RIYOUSYA_ID"))
                    End If
                    ' The header cells below come from the customer's first row. They are
                    ' rewritten from the current row on each 12-line page break.
                    XlsxReport1.Page.Start("新価格案内", "1")

                    iCounterCount += 1
                    lblMessage.Text = iCounterCount.ToString & "番目" & vbCrLf & vbCrLf & dr("SEI").ToString & " " & dr("MEI").ToString & " 様の印刷準備中です。"
                    lblMessage.Refresh()

                    ' The line index, the ratio placeholder and the rental total all restart for
                    ' each customer. keiyakuSum, however, keeps growing across that customer's
                    ' page breaks.
                    iMeisaiRow = 0
                    iYoshikiID = 0
                    keiyakuSum = 0

                    'ページの名前をセット
                    XlsxReport1.Page.Name = dr("SEI").ToString & " " & dr("MEI").ToString
                    XlsxReport1.Cell("**フリガナ").Value = dr("KANA_SEI").ToString & " " & dr("KANA_MEI").ToString
                    XlsxReport1.Cell("**利用者名").Value = dr("SEI").ToString & " " & dr("MEI").ToString

                    ' A blank postcode leaves the template cell untouched instead of printing a
                    ' bare "〒".
                    If Not dr("POST_NO").ToString = "" Then
                        XlsxReport1.Cell("**郵便番号").Value = "〒" & dr("POST_NO").ToString
                    End If
                    XlsxReport1.Cell("**住所1").Value = dr("ADDR1").ToString
                    XlsxReport1.Cell("**住所2").Value = dr("ADDR2").ToString

                    ' The inner loop writes one detail line per row. It ends either at the first
                    ' row of another customer, leaving that row unread for the next pass, or at
                    ' the end of the data.
                    Do While dr.HasRows
                        ' Rows of the same customer are contiguous only because of the ORDER BY in
                        ' CreatePrintSQL.
                        If iDrRiyousyaID = CInt(dr("RIYOUSYA_ID")) Then
                            '商品コード
                            XlsxReport1.Cell("**商品コード", 0, iMeisaiRow).Value = dr("ITEM_CODE").ToString
                            '商品名
                            XlsxReport1.Cell("**商品名", 0, iMeisaiRow).Value = dr("ITEM_NAME").ToString
                            'メーカー名
                            XlsxReport1.Cell("**メーカー名", 0, iMeisaiRow).Value = dr("MAKER_NAME").ToString
                            '数量
                            XlsxReport1.Cell("**数量", 0, iMeisaiRow).Value = CInt(dr("VOLUME"))
                            '月額金額
                            XlsxReport1.Cell("**月額金額", 0, iMeisaiRow).Attr.Format = "#,##0"
                            XlsxReport1.Cell("**月額金額", 0, iMeisaiRow).Value = CInt(dr("SUBTOTAL_PRICE"))
                            ' keiyakuSum is the SUBTOTAL_PRICE total that SetKaigoFutan uses to
                            ' compute the monthly co-payment.
                            keiyakuSum += CInt(dr("SUBTOTAL_PRICE"))
                            '消費税
                            Dim sKazei As String = ""
                            ' ZEI_KUBUN values other than 1, 2 and 3 leave the tax cell empty.
                            Select Case CInt(dr("ZEI_KUBUN"))
                                Case 1
                                    sKazei = "課税"
                                Case 2
                                    sKazei = "非課税"
                                Case 3
                                    sKazei = "内税"
                            End Select
                            XlsxReport1.Cell("**消費税", 0, iMeisaiRow).Value = sKazei
                            '備考
                            Dim sBikou As String = ""
                            ' Only kkStop rows get a remark. kkKeiyaku and kkRestart rows get an
                            ' empty string.
                            If CInt(dr("KEIYAKU_TYPE")) = TKeiyakuKubun.kkStop Then
                                sBikou = "中止"
                            End If
                            XlsxReport1.Cell("**備考", 0, iMeisaiRow).Value = sBikou

                            iMeisaiRow += 1

                            If iMeisaiRow >= 12 Then
                                XlsxReport1.Page.End()
                                XlsxReport1.Page.Start("新価格案内", "1")
                                iMeisaiRow = 0
                                XlsxReport1.Page.Name = dr("SEI").ToString & " " & dr("MEI").ToString
                                XlsxReport1.Cell("**フリガナ").Value = dr("KANA_SEI").ToString & " " & dr("KANA_MEI").ToString
                                XlsxReport1.Cell("**利用者名").Value = dr("SEI").ToString & " " & dr("MEI").ToString

                                If Not dr("POST_NO").ToString = "" Then
                                    XlsxReport1.Cell("**郵便番号").Value = "〒" & dr("POST_NO").ToString
                                End If
                                XlsxReport1.Cell("**住所1").Value = dr("ADDR1").ToString
                                XlsxReport1.Cell("**住所2").Value = dr("ADDR2").ToString
                            End If

                            '次のレコードを読込成功しなかったとき
                            If dr.Read() = False Then
                                '介護保険
                                SetKaigoFutan(cmdKaigo, XlsxReport1, iDrRiyousyaID, iYoshikiID, keiyakuSum)
                                ' The last customer's page is ended after the inner loop, and this
                                ' flag then exits the outer loop.
                                bNextLoop = True
                                Exit Do
                            End If
                        Else
                            '介護保険
                            SetKaigoFutan(cmdKaigo, XlsxReport1, iDrRiyousyaID, iYoshikiID, keiyakuSum)
                            ' 次レコードループにGO!!
                            Exit Do
                        End If
                    Loop

                    ' Ends the customer's current page, which SetKaigoFutan has just filled in.
                    XlsxReport1.Page.End()

                    ' When the inner loop stopped on another customer's row, that row becomes the
                    ' customer for the next pass. After the last row, dr has no current row to
                    ' read, so this step is skipped.
                    If bNextLoop = False Then
                        iDrRiyousyaID = CInt(dr("RIYOUSYA_ID"))
                    End If

                    ' Lets the label refresh and a close request reach FormMain_FormClosing
                    ' between customers.
                    Application.DoEvents()

                Catch ex As Exception
                    ' Any exception, such as CInt on a NULL column, stops the whole run. The pages
                    ' finished so far are still ended and previewed.
                    Console.WriteLine(ex.Message)
                    MessageBox.Show(Me, ex.Message, "印刷", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Warning)
                    Exit Do
                End Try
                If bNextLoop = True Then
                    Exit Do
                End If
            Loop
            ' Ends whichever page is still open after the loop, including the one started before
            ' the loop when the result is empty.
            XlsxReport1.Page.End()
            XlsxReport1.Report.End()


        Finally

            ' The reader must be closed here, because otherwise it would stay open on the shared
            ' connection until the form closes.
            dr.Close()
            Me.Cursor = Cursors.Default
        End Try

        Viewer.DocumentTitle = "福祉用具貸与納品書及び確認書"
        Viewer.EnableSave = True
        ' TotalCount is read after Report.End, so it includes every page generated above.
        Viewer.TotalPage = XlsxReport1.Page.TotalCount

        Viewer.ViewerControl1.Document = XlsxReport1.Document
        ' ShowDialog blocks until the preview window is closed, and only then are the report
        ' objects disposed and the form closed.
        Viewer.ShowDialog(Me)
        Viewer.Dispose()


        XlsxReport1.Dispose()

        ' The form closes after a single run, so this routine runs at most once per form instance.
        Me.Close()

    End Sub

    ''' <summary>
    ''' 介護保険負担割合
    ''' </summary>
    ''' <param name="cmdKaigo">コマンド</param>
    ''' <param name="XlsxReport1">エクセルオブジェクト</param>
    ''' <param name="RiyousyaID">利用者ID</param>
    ''' <param name="Ratio">負担割合</param>
    ''' <param name="SumRental">月額合計金額</param>
    ''' <remarks></remarks>
    Private Sub SetKaigoFutan(ByVal cmdKaigo As FbCommand, ByVal XlsxReport1 As AdvanceSoftware.VBReport7.Xlsx.XlsxReport, ByVal RiyousyaID As Integer, ByVal Ratio As Integer, ByVal SumRental As Integer)

        ' Only the value changes between calls. The parameter itself was added once when Load
        ' created cmdKaigo.
        cmdKaigo.Parameters("@RIYOUSYA_ID").Value = RiyousyaID

        ' This reader is opened while the cmdPrint reader is still open, so both use the shared
        ' connection at the same time.
        Dim drKaigo As FbDataReader = cmdKaigo.ExecuteReader
        Try

            ' The incoming Ratio argument is always overwritten. It becomes PROVIDE_RATIO from the
            ' newest row, or -1 when the customer has no care-insurance history.
            If drKaigo.Read = True Then
                Ratio = CInt(drKaigo("PROVIDE_RATIO"))
            Else
                ' -1 selects the dash output below, so a customer without a history row still gets
                ' both cells filled.
                Ratio = -1
            End If
        Finally
            drKaigo.Close()
        End Try

        Dim iRatio, iKei As Integer
        ' A stored ratio of exactly 0 prints zero for both the share and the amount, without any
        ' arithmetic.
        If Ratio = 0 Then
            XlsxReport1.Cell("**負担割合", 0, 0).Value = "（　 ０ 割 ）"
            XlsxReport1.Cell("**月額負担額", 0, 0).Value = "（ ０ 円 ）"
        ElseIf Ratio > 0 Then
            ' For example, Ratio 90 gives (100 - 90) \ 10 = 1, printed as full-width "１ 割". Ratio
            ' 80 gives 2.
            iRatio = (100 - Ratio) \ 10
            XlsxReport1.Cell("**負担割合", 0, 0).Value = "（　 " & StrConv(iRatio.ToString, VbStrConv.Wide) & " 割 ）"
            If Ratio < 100 Then
                ' The rental total is divided by 10 before multiplying, so the remainder is
                ' dropped first. For example, 12,345 yen at iRatio 1 gives 1234 * 1 = "1,234 円",
                ' and at iRatio 2 gives 2,468.
                iKei = (SumRental \ 10) * iRatio
                XlsxReport1.Cell("**月額負担額", 0, 0).Value = "（ " & iKei.ToString("#,##0") & " 円 ）"
            Else
                ' Ratio 100 reaches this branch and prints a zero amount; the share computed above
                ' is then 0.
                XlsxReport1.Cell("**月額負担額", 0, 0).Value = "（ ０ 円 ）"
            End If
        Else
            ' Reached only through the -1 set when no history row exists, because a stored
            ' negative ratio is the only other way here.
            XlsxReport1.Cell("**負担割合", 0, 0).Value = "（ －－－ ）"
            XlsxReport1.Cell("**月額負担額", 0, 0).Value = "（ －－－ ）"
        End If
    End Sub


    ''' <summary>
    ''' Lists one entry per customer on the "利用者一覧" sheet, 30 customers per page. The detail count
    ''' and the running and stopped rental totals for each customer are written when the next
    ''' customer's first row arrives, and after the loop for the last one.
    ''' </summary>
    Private Sub SyouhizeiList()



        Dim iCount As Integer = 0
        Dim iGoukei As Integer = 0
        Dim StopPrice As Integer = 0
        Dim dr As FbDataReader
        ' -1 guarantees that the first row is seen as a new customer. MeisaiExist is still False
        ' at that point, so no totals are written for a customer that does not exist.
        Dim iDrRiyousyaID As Integer = -1
        ' Is True once the current customer has counted a row. This decides whether totals are
        ' pending for the previous customer.
        Dim MeisaiExist As Boolean = False
        Dim XlsxReport1 As New AdvanceSoftware.VBReport7.Xlsx.XlsxReport()
        XlsxReport1.ExcelMode = False
        XlsxReport1.FileName = ExcelFile
        Dim Viewer As New PPLib.frmPreview
        Viewer.WindowState = FormWindowState.Maximized
        Viewer.ViewerControl1.Clear()

        XlsxReport1.Report.Start()
        XlsxReport1.Report.File()

        ' cmdList is created only in mode "2", and Shown calls this routine only in that mode.
        dr = cmdList.ExecuteReader()

        Try
            Me.Cursor = Cursors.WaitCursor
            MeisaiExist = False
            Dim iKyoriRow As Integer = 0
            ' Unlike SyouhizeiExcelPrint, this loop advances with Read on every pass and ends
            ' normally when the rows run out.
            Do While dr.Read()

                ' The customer changes only where RIYOUSYA_ID differs from the previous row, which
                ' depends on the ORDER BY in IkouDenpyoSQL.
                If iDrRiyousyaID <> CInt(dr("RIYOUSYA_ID")) Then
                    ' The totals go to the previous customer's line. iKyoriRow still points there,
                    ' and they are written before any page break below.
                    If MeisaiExist = True Then
                        XlsxReport1.Cell("**契約数", 0, iKyoriRow * 2).Value = iCount
                        XlsxReport1.Cell("**契約中", 0, iKyoriRow * 2).Attr.Format = "#,##0"
                        XlsxReport1.Cell("**契約中", 0, iKyoriRow * 2).Value = iGoukei
                        XlsxReport1.Cell("**中止中", 0, iKyoriRow * 2).Attr.Format = "#,##0"
                        XlsxReport1.Cell("**中止中", 0, iKyoriRow * 2).Value = StopPrice
                        iKyoriRow += 1
                    End If
                    MeisaiExist = False
                    iCount = 0
                    iGoukei = 0
                    StopPrice = 0

                    If iKyoriRow >= 30 Then
                        XlsxReport1.Page.End()
                        iKyoriRow = 0
                    End If
                    ' True for the very first customer and right after each page break, so each
                    ' page is started exactly once.
                    If iKyoriRow = 0 Then
                        XlsxReport1.Page.Start("利用者一覧", "1")
                        XlsxReport1.Page.Name = "改定利用者一覧"
                    End If
                    ' Every header cell below, including the new-contract columns, comes from the
                    ' customer's first row only. Later rows of the same customer only add to the
                    ' totals.
                    XlsxReport1.Cell("**利用者ID", 0, iKyoriRow * 2).Value = CInt(dr("RIYOUSYA_ID"))
                    XlsxReport1.Cell("**フリガナ", 0, iKyoriRow * 2).Value = dr("KANA_SEI").ToString & " " & dr("KANA_MEI").ToString
                    XlsxReport1.Cell("**氏名", 0, iKyoriRow * 2).Value = dr("SEI").ToString & " " & dr("MEI").ToString
                    ' Any SEX value other than 1 prints "女".
                    If CInt(dr("SEX")) = 1 Then
                        XlsxReport1.Cell("**性別", 0, iKyoriRow * 2).Value = "男"
                    Else
                        XlsxReport1.Cell("**性別", 0, iKyoriRow * 2).Value = "女"
                    End If
                    XlsxReport1.Cell("**担当者", 0, iKyoriRow * 2).Value = dr("TANTOU_NAME").ToString
                    ' The new contract code and the old totals are shown only when the first row's
                    ' contract matched the 191001 prefix test in the NEW_KEIYAKU subquery.
                    If CInt(dr("NEW_KEIYAKU")) = 1 Then
                        XlsxReport1.Cell("**新契約番号", 0, iKyoriRow * 2).Value = dr("KEIYAKU_CODE").ToString
                        ' A SUM with no matching rows returns NULL. The cell is then left blank
                        ' instead of showing 0.
                        If dr("OLD_KEIYAKU_PRICE") IsNot DBNull.Value Then
                            XlsxReport1.Cell("**旧契約中", 0, iKyoriRow * 2).Attr.Format = "#,##0"
                            XlsxReport1.Cell("**旧契約中", 0, iKyoriRow * 2).Value = CInt(dr("OLD_KEIYAKU_PRICE"))
                        End If
                        If dr("OLD_STOP_PRICE") IsNot DBNull.Value Then
                            XlsxReport1.Cell("**旧中止中", 0, iKyoriRow * 2).Attr.Format = "#,##0"
                            XlsxReport1.Cell("**旧中止中", 0, iKyoriRow * 2).Value = CInt(dr("OLD_STOP_PRICE"))
                        End If
                    End If

                    ' For example, rows of kkKeiyaku 5,000, kkStop 2,000 and kkRestart 3,000 end
                    ' with iCount 3, iGoukei 8,000 and StopPrice 2,000.
                    Select Case CInt(dr("KEIYAKU_TYPE"))
                        Case TKeiyakuKubun.kkKeiyaku
                            iGoukei += CInt(dr("RENTAL_PRICE"))
                            iCount += 1
                            MeisaiExist = True
                        Case TKeiyakuKubun.kkRestart
                            iGoukei += CInt(dr("RENTAL_PRICE"))
                            iCount += 1
                            MeisaiExist = True
                        Case TKeiyakuKubun.kkStop
                            StopPrice += CInt(dr("RENTAL_PRICE"))
                            iCount += 1
                            MeisaiExist = True
                    End Select

                    iDrRiyousyaID = CInt(dr("RIYOUSYA_ID"))
                Else
                    ' The same per-type accumulation as above, for the customer's later rows.
                    ' MeisaiExist is already set and stays True.
                    Select Case CInt(dr("KEIYAKU_TYPE"))
                        Case TKeiyakuKubun.kkKeiyaku
                            iGoukei += CInt(dr("RENTAL_PRICE"))
                            iCount += 1
                        Case TKeiyakuKubun.kkRestart
                            iGoukei += CInt(dr("RENTAL_PRICE"))
                            iCount += 1
                        Case TKeiyakuKubun.kkStop
                            StopPrice += CInt(dr("RENTAL_PRICE"))
                            iCount += 1
                    End Select
                    iDrRiyousyaID = CInt(dr("RIYOUSYA_ID"))
                End If
            Loop
            '最後の利用者の合計
            If MeisaiExist = True Then
                ' Without this step the last customer's totals would never be written, because no
                ' following customer row triggers them.
                XlsxReport1.Cell("**契約数", 0, iKyoriRow * 2).Value = iCount
                XlsxReport1.Cell("**契約中", 0, iKyoriRow * 2).Attr.Format = "#,##0"
                XlsxReport1.Cell("**契約中", 0, iKyoriRow * 2).Value = iGoukei
                XlsxReport1.Cell("**中止中", 0, iKyoriRow * 2).Attr.Format = "#,##0"
                XlsxReport1.Cell("**中止中", 0, iKyoriRow * 2).Value = StopPrice
            End If
            ' Ends the last page. When the result is empty, no page was started above.
            XlsxReport1.Page.End()

            XlsxReport1.Report.End()


        Finally

            dr.Close()
            Me.Cursor = Cursors.Default
        End Try

        Viewer.DocumentTitle = "福祉用具貸与納品書及び確認書"
        Viewer.EnableSave = True
        Viewer.TotalPage = XlsxReport1.Page.TotalCount

        Viewer.ViewerControl1.Document = XlsxReport1.Document
        Viewer.ShowDialog(Me)
        Viewer.Dispose()


        XlsxReport1.Dispose()

        Me.Close()

    End Sub

    ''' <summary>
    ''' Builds the same row set and ordering as CreatePrintSQL, but without the item, maker and
    ''' address columns, because only the list uses it.
    ''' </summary>
    Private Sub IkouDenpyoSQL()

        ' Clearing the builder first means a repeated call replaces the SQL instead of appending
        ' to it.
        SQLIkouDenpyo.Length = 0

        SQLIkouDenpyo.AppendLine("SELECT")
        SQLIkouDenpyo.AppendLine("  R_KEIYAKU.KEIYAKU_ID,")
        SQLIkouDenpyo.AppendLine("  R_KEIYAKU.KEIYAKU_CODE,")
        SQLIkouDenpyo.AppendLine("  R_KEIYAKU.DEALER_ID,")
        SQLIkouDenpyo.AppendLine("  R_KEIYAKU.RIYOUSYA_ID,")
        SQLIkouDenpyo.AppendLine("  R_KEIYAKU.TANTOU_CODE,")
        SQLIkouDenpyo.AppendLine("  R_KEIYAKU.DENPYO_DATE,")
        SQLIkouDenpyo.AppendLine("  R_KEIYAKU.START_DATE,")
        SQLIkouDenpyo.AppendLine("  R_KEIYAKU.SEIKYU_DATE,")
        SQLIkouDenpyo.AppendLine("  R_KEIYAKU.HIKAZEI_YEN,")
        SQLIkouDenpyo.AppendLine("  R_KEIYAKU.KAZEI_YEN,")
        SQLIkouDenpyo.AppendLine("  R_KEIYAKU.SYOUHIZEI_YEN,")
        SQLIkouDenpyo.AppendLine("  R_KEIYAKU.GOUKEI_YEN,")
        SQLIkouDenpyo.AppendLine("  R_KEIYAKU.BIKOU,")

        SQLIkouDenpyo.AppendLine("  (")
        SQLIkouDenpyo.AppendLine("    SELECT")
        SQLIkouDenpyo.AppendLine("      COUNT(T1.KEIYAKU_CODE)")
        SQLIkouDenpyo.AppendLine("    FROM")
        SQLIkouDenpyo.AppendLine("      R_KEIYAKU AS T1")
        SQLIkouDenpyo.AppendLine("    WHERE")
        SQLIkouDenpyo.AppendLine("      T1.RIYOUSYA_ID = R_KEIYAKU.RIYOUSYA_ID")
        SQLIkouDenpyo.AppendLine("      AND T1.KEIYAKU_ID = R_KEIYAKU.KEIYAKU_ID")
        SQLIkouDenpyo.AppendLine("      AND LEFT(T1.KEIYAKU_CODE, 6) = 191001")
        SQLIkouDenpyo.AppendLine("  ) AS NEW_KEIYAKU,")

        SQLIkouDenpyo.AppendLine("(")
        SQLIkouDenpyo.AppendLine("  SELECT")
        SQLIkouDenpyo.AppendLine("    SUM(W_KEIYAKU_MEISAI.SUBTOTAL_PRICE)")
        SQLIkouDenpyo.AppendLine("  FROM")
        SQLIkouDenpyo.AppendLine("    W_KEIYAKU")
        SQLIkouDenpyo.AppendLine("    LEFT OUTER JOIN W_KEIYAKU_MEISAI ON (W_KEIYAKU.KEIYAKU_ID = W_KEIYAKU_MEISAI.KEIYAKU_ID)")
        SQLIkouDenpyo.AppendLine("    LEFT OUTER JOIN W_KEIYAKU_HISTORY ON (W_KEIYAKU.KEIYAKU_ID = W_KEIYAKU_HISTORY.KEIYAKU_ID AND W_KEIYAKU_MEISAI.KEIYAKU_MEISAI_ID = W_KEIYAKU_HISTORY.KEIYAKU_MEISAI_ID)")
        SQLIkouDenpyo.AppendLine("  WHERE")
        SQLIkouDenpyo.AppendLine("    W_KEIYAKU.RIYOUSYA_ID = R_KEIYAKU.RIYOUSYA_ID")
        SQLIkouDenpyo.AppendLine("    AND (W_KEIYAKU_HISTORY.KEIYAKU_TYPE=1 OR W_KEIYAKU_HISTORY.KEIYAKU_TYPE=4)")
        SQLIkouDenpyo.AppendLine(") AS OLD_KEIYAKU_PRICE,")

        SQLIkouDenpyo.AppendLine("(")
        SQLIkouDenpyo.AppendLine("  SELECT")
        SQLIkouDenpyo.AppendLine("    SUM(W_KEIYAKU_MEISAI.SUBTOTAL_PRICE)")
        SQLIkouDenpyo.AppendLine("  FROM")
        SQLIkouDenpyo.AppendLine("    W_KEIYAKU")
        SQLIkouDenpyo.AppendLine("    LEFT OUTER JOIN W_KEIYAKU_MEISAI ON (W_KEIYAKU.KEIYAKU_ID = W_KEIYAKU_MEISAI.KEIYAKU_ID)")
        SQLIkouDenpyo.AppendLine("    LEFT OUTER JOIN W_KEIYAKU_HISTORY ON (W_KEIYAKU.KEIYAKU_ID = W_KEIYAKU_HISTORY.KEIYAKU_ID AND W_KEIYAKU_MEISAI.KEIYAKU_MEISAI_ID = W_KEIYAKU_HISTORY.KEIYAKU_MEISAI_ID)")
        SQLIkouDenpyo.AppendLine("  WHERE")
        SQLIkouDenpyo.AppendLine("    W_KEIYAKU.RIYOUSYA_ID = R_KEIYAKU.RIYOUSYA_ID")
        SQLIkouDenpyo.AppendLine("    AND (W_KEIYAKU_HISTORY.KEIYAKU_TYPE=3)")
        SQLIkouDenpyo.AppendLine(") AS OLD_STOP_PRICE,")

        SQLIkouDenpyo.AppendLine("  R_KEIYAKU_MEISAI.ROW_NO,")
        SQLIkouDenpyo.AppendLine("  R_KEIYAKU_MEISAI.KEIYAKU_MEISAI_ID,")
        SQLIkouDenpyo.AppendLine("  R_KEIYAKU_MEISAI.ITEM_ID,")
        SQLIkouDenpyo.AppendLine("  R_KEIYAKU_MEISAI.SERVICE_CODE,")
        SQLIkouDenpyo.AppendLine("  R_KEIYAKU_MEISAI.SERVICE_POINT,")
        SQLIkouDenpyo.AppendLine("  R_KEIYAKU_MEISAI.UNIT_NAME,")
        SQLIkouDenpyo.AppendLine("  R_KEIYAKU_MEISAI.ZEI_KUBUN,")
        SQLIkouDenpyo.AppendLine("  R_KEIYAKU_MEISAI.RENTAL_PRICE,")
        SQLIkouDenpyo.AppendLine("  R_KEIYAKU_MEISAI.VOLUME,")
        SQLIkouDenpyo.AppendLine("  R_KEIYAKU_MEISAI.SUBTOTAL_PRICE,")
        SQLIkouDenpyo.AppendLine("  R_KEIYAKU_MEISAI.MADE_CODE,")
        SQLIkouDenpyo.AppendLine("  R_KEIYAKU_MEISAI.MARUME_KUBUN,")
        SQLIkouDenpyo.AppendLine("  R_KEIYAKU_HISTORY.KEIYAKU_DATE,")
        SQLIkouDenpyo.AppendLine("  R_KEIYAKU_HISTORY.KEIYAKU_TYPE,")
        SQLIkouDenpyo.AppendLine("  M_RIYOUSYA.SEI,")
        SQLIkouDenpyo.AppendLine("  M_RIYOUSYA.MEI,")
        SQLIkouDenpyo.AppendLine("  M_RIYOUSYA.KANA_SEI,")
        SQLIkouDenpyo.AppendLine("  M_RIYOUSYA.KANA_MEI,")
        SQLIkouDenpyo.AppendLine("  M_RIYOUSYA.SEX,")
        SQLIkouDenpyo.AppendLine("  M_TANTOU.TANTOU_NAME")
        SQLIkouDenpyo.AppendLine("FROM")
        SQLIkouDenpyo.AppendLine("  R_KEIYAKU")
        SQLIkouDenpyo.AppendLine("  LEFT OUTER JOIN R_KEIYAKU_HISTORY ON R_KEIYAKU.KEIYAKU_ID = R_KEIYAKU_HISTORY.KEIYAKU_ID")
        SQLIkouDenpyo.AppendLine("  LEFT OUTER JOIN R_KEIYAKU_MEISAI ON R_KEIYAKU.KEIYAKU_ID = R_KEIYAKU_MEISAI.KEIYAKU_ID AND R_KEIYAKU_HISTORY.KEIYAKU_MEISAI_ID = R_KEIYAKU_MEISAI.KEIYAKU_MEISAI_ID")
        SQLIkouDenpyo.AppendLine("  LEFT OUTER JOIN M_RIYOUSYA ON R_KEIYAKU.RIYOUSYA_ID = M_RIYOUSYA.RIYOUSYA_ID")
        SQLIkouDenpyo.AppendLine("  LEFT OUTER JOIN M_TANTOU ON R_KEIYAKU.TANTOU_CODE = M_TANTOU.TANTOU_CODE")
        SQLIkouDenpyo.AppendLine("WHERE")
        SQLIkouDenpyo.AppendLine("  NOT R_KEIYAKU_MEISAI.KEIYAKU_MEISAI_ID IS NULL")
        SQLIkouDenpyo.AppendLine("  AND R_KEIYAKU_HISTORY.END_DATE=99999999")
        SQLIkouDenpyo.AppendLine("  AND (R_KEIYAKU_HISTORY.KEIYAKU_TYPE=" & CInt(TKeiyakuKubun.kkKeiyaku).ToString)
        SQLIkouDenpyo.AppendLine("    OR R_KEIYAKU_HISTORY.KEIYAKU_TYPE=" & CInt(TKeiyakuKubun.kkRestart).ToString)
        SQLIkouDenpyo.AppendLine("    OR R_KEIYAKU_HISTORY.KEIYAKU_TYPE=" & CInt(TKeiyakuKubun.kkStop).ToString)
        SQLIkouDenpyo.AppendLine("      )")

        ' This ordering keeps each customer's rows contiguous, which SyouhizeiList's RIYOUSYA_ID
        ' comparison depends on.
        SQLIkouDenpyo.AppendLine("ORDER BY")
        SQLIkouDenpyo.AppendLine("  M_RIYOUSYA.KANA_SEI,")
        SQLIkouDenpyo.AppendLine("  M_RIYOUSYA.KANA_MEI,")
        SQLIkouDenpyo.AppendLine("  R_KEIYAKU.RIYOUSYA_ID,")
        SQLIkouDenpyo.AppendLine("  R_KEIYAKU.KEIYAKU_ID,")
        SQLIkouDenpyo.AppendLine("  R_KEIYAKU_MEISAI.ROW_NO")
    End Sub

    Private Sub FormMain_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Only sets the flag and never cancels the close. SyouhizeiExcelPrint sees the flag at its
        ' next customer and exits.
        FormButtonClose = True
    End Sub
End Class
