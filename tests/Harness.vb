Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Windows.Forms
Imports FirebirdSql.Data.FirebirdClient

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A database made from the shipped schema on the local server, with the rows a test inserts.
''' </summary>
Friend Class TestDatabase
    Implements IDisposable

    Friend ReadOnly File As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".fdb")
    Private ReadOnly con As FbConnection

    Friend Sub New()
        Dim cs As String = "DataSource=localhost;Port=3050;Database=" & File & ";User=SYSDBA;Password=masterkey;Charset=UTF8"
        FbConnection.CreateDatabase(cs)
        con = New FbConnection(cs)
        con.Open()
        Dim schema As String = Regex.Replace(IO.File.ReadAllText(Path.Combine(Harness.Dir, "schema.sql")), "/\*.*?\*/", "", RegexOptions.Singleline)
        For Each ddl As String In schema.Split(";"c).Where(Function(s) s.Trim() <> "")
            Execute(ddl)
        Next
    End Sub

    ''' <summary>Runs sql with values as the parameters @p0, @p1, ...</summary>
    Friend Sub Execute(ByVal sql As String, ByVal ParamArray values As Object())
        Using cmd As FbCommand = con.CreateCommand()
            cmd.CommandText = sql
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i.ToString, values(i))
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Friend Sub Customer(ByVal id As Integer, ByVal sei As String, ByVal mei As String, ByVal kanaSei As String, ByVal kanaMei As String, ByVal sex As Integer, ByVal postNo As String)
        Execute("INSERT INTO M_RIYOUSYA VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8)", id, sei, mei, kanaSei, kanaMei, sex, postNo, "住所1-" & id.ToString, "住所2-" & id.ToString)
    End Sub

    Friend Sub Contract(ByVal keiyakuId As Integer, ByVal code As String, ByVal riyousyaId As Integer)
        Execute("INSERT INTO R_KEIYAKU (KEIYAKU_ID, KEIYAKU_CODE, RIYOUSYA_ID, TANTOU_CODE) VALUES (@p0, @p1, @p2, 'T1')", keiyakuId, code, riyousyaId)
    End Sub

    ''' <summary>A current detail row of the contract, item itemId, with its history of the given type.</summary>
    Friend Sub Detail(ByVal keiyakuId As Integer, ByVal meisaiId As Integer, ByVal itemId As Integer, ByVal zeiKubun As Integer, ByVal price As Integer, ByVal keiyakuType As Integer)
        Execute("INSERT INTO R_KEIYAKU_MEISAI (KEIYAKU_ID, KEIYAKU_MEISAI_ID, ROW_NO, ITEM_ID, ZEI_KUBUN, RENTAL_PRICE, VOLUME, SUBTOTAL_PRICE) VALUES (@p0, @p1, @p1, @p2, @p3, @p4, 1, @p4)", keiyakuId, meisaiId, itemId, zeiKubun, price)
        Execute("INSERT INTO R_KEIYAKU_HISTORY VALUES (@p0, @p1, 20191001, @p2, 99999999)", keiyakuId, meisaiId, keiyakuType)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        con.Dispose()
    End Sub
End Class

''' <summary>A page of the preview: its tab's name and the text of each cell, by address.</summary>
Friend Class PreviewPage
    Friend ReadOnly Name As String
    Private ReadOnly cells As New Dictionary(Of String, String)

    Friend Sub New(ByVal tab As TabPage)
        Name = tab.Text
        For Each row As DataGridViewRow In CType(tab.Controls(0), DataGridView).Rows
            For Each cell As DataGridViewCell In row.Cells
                cells(Chr(65 + cell.ColumnIndex) & (row.Index + 1).ToString) = CStr(cell.Value)
            Next
        Next
    End Sub

    ''' <summary>The text shown at address (e.g. "B23"), "" where nothing is shown.</summary>
    Default Friend ReadOnly Property Text(ByVal address As String) As String
        Get
            Dim shown As String = Nothing
            cells.TryGetValue(address, shown)
            Return If(shown, "")
        End Get
    End Property
End Class

Friend Module Harness

    Friend ReadOnly Dir As String = AppDomain.CurrentDomain.BaseDirectory

    ''' <summary>
    ''' Sets the shared arguments as Sub Main does and runs FormMain. Returns the pages of the
    ''' preview that opens, which is then closed, or Nothing when none opens. With
    ''' closeWhilePreparing the main window is closed once it shows the customer in preparation.
    ''' </summary>
    Friend Function RunFormMain(ByVal database As String, ByVal mode As String, Optional ByVal closeWhilePreparing As Boolean = False) As List(Of PreviewPage)
        FirebirdFile = database
        ExcelFile = Path.Combine(Dir, "template.xlsx")
        PrintMode = mode
        Dim result As List(Of PreviewPage) = Nothing
        Dim failure As Exception = Nothing
        Dim work As ThreadStart =
            Sub()
                Try
                    Dim main As New FormMain
                    Dim context As New ApplicationContext(main)
                    Dim poll As New Windows.Forms.Timer With {.Interval = 10}
                    AddHandler poll.Tick,
                        Sub()
                            Dim preview As PPLib.frmPreview = Application.OpenForms.OfType(Of PPLib.frmPreview)().FirstOrDefault()
                            If preview IsNot Nothing AndAlso preview.Visible Then
                                result = preview.ViewerControl1.TabPages.Cast(Of TabPage)().Select(Function(tab) New PreviewPage(tab)).ToList()
                                preview.Close()
                            ElseIf main.IsDisposed Then
                                ' Mono sends the end of the loop to the main form's window, which is
                                ' lost when that form closed before the loop began.
                                context.MainForm = Nothing
                                Application.ExitThread()
                            ElseIf closeWhilePreparing AndAlso main.lblMessage.Text.Contains("番目") Then
                                main.Close()
                            End If
                        End Sub
                    poll.Start()
                    Application.Run(context)
                    poll.Dispose()
                Catch ex As Exception
                    failure = ex
                End Try
            End Sub
        Dim ui As New Thread(work)
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        ui.Join()
        If failure IsNot Nothing Then Throw New Exception("FormMain failed", failure)
        Return result
    End Function

    ''' <summary>
    ''' Starts the program as a user does, copies the text of the message box it shows (Ctrl+C),
    ''' presses OK and returns the text with the program's exit code, or -1 when it goes on.
    ''' </summary>
    Friend Function StartupMessage(ByVal ParamArray args As String()) As Tuple(Of String, Integer)
        Dim exe As String = Path.Combine(Dir, "RentalKaiteiPrint.exe")
        Dim program As Process = Process.Start(New ProcessStartInfo("mono", String.Join(" ", {exe}.Concat(args).Select(Function(a) """" & a & """"))) With {.UseShellExecute = False})
        Dim text As String = ""
        For i As Integer = 1 To 100
            Thread.Sleep(200)
            Tool("xdotool", "key ctrl+c")
            text = Tool("xclip", "-o -selection clipboard")
            If text <> "" Then Exit For
        Next
        Tool("xdotool", "key Return")
        If Not program.WaitForExit(20000) Then
            program.Kill()
            Return Tuple.Create(text, -1)
        End If
        Return Tuple.Create(text, program.ExitCode)
    End Function

    Private Function Tool(ByVal name As String, ByVal args As String) As String
        Dim p As Process = Process.Start(New ProcessStartInfo(name, args) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
        Dim output As String = p.StandardOutput.ReadToEnd()
        p.WaitForExit()
        Return output
    End Function

End Module
