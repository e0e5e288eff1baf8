''' <summary>
''' Reads the database file, report workbook and print mode from the command line into ModuleShare's
''' shared fields, then starts FormMain. Too few arguments or a missing file shows a message and
''' ends the process before any form is created.
''' </summary>
Module ModuleMain

    Public Sub Main()

        Dim cmds As String() = Environment.GetCommandLineArgs()
        ' Index 0 holds the executable path, so more than three entries means at least three user
        ' arguments; with extras, only the last three count, e.g. five entries use indexes 2 to 4.
        If cmds.Length > 3 Then
            FirebirdFile = cmds(cmds.Length - 3)
            If System.IO.File.Exists(FirebirdFile) = False Then
                MessageBox.Show("データベースファイルが見つかりませんでした。" & vbCrLf & _
                                "場所：" & FirebirdFile & vbCrLf & _
                                "処理を終了します。")
                End
            End If

            ExcelFile = cmds(cmds.Length - 2)
            If System.IO.File.Exists(ExcelFile) = False Then
                MessageBox.Show("帳票（エクセル）ファイルが見つかりませんでした。" & vbCrLf & _
                                "場所：" & ExcelFile & vbCrLf & _
                                "処理を終了します。")
                End
            End If

            ' The print mode is stored as text and is not checked here.
            PrintMode = cmds(cmds.Length - 1)

        Else
            MessageBox.Show("パラメータが必要です。" & vbCrLf & _
                            "第１：データベースファイル名" & vbCrLf & _
                            "第２：帳票(xlsx)ファイル" & vbCrLf & _
                            "第３：印刷モード(1：新価格案内 2：利用者一覧)" _
                            )
            End
        End If

        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)
        Application.Run(New FormMain)

    End Sub

End Module
