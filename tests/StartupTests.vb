Imports System.IO
Imports Xunit

''' <summary>The program started as a user starts it, with the message box it shows.</summary>
Public Class StartupTests

    Private ReadOnly template As String = Path.Combine(Harness.Dir, "template.xlsx")
    ''' <summary>
    ''' schema.sql exists but is not a database, so it serves where an existing file is needed.
    ''' </summary>
    Private ReadOnly schema As String = Path.Combine(Harness.Dir, "schema.sql")

    <Fact>
    Public Sub FewerThanThreeArgumentsShowTheParametersAndEnd()
        ' No arguments, one, or two each fall short of three and must all give the same message.
        For Each args As String() In New String()() {New String() {}, New String() {schema}, New String() {schema, template}}
            Dim shown As Tuple(Of String, Integer) = StartupMessage(args)
            Assert.Contains("パラメータが必要です。", shown.Item1)
            Assert.Contains("第３：印刷モード", shown.Item1)
            Assert.Equal(0, shown.Item2)
        Next
    End Sub

    <Fact>
    Public Sub MissingDatabaseOrTemplateShowsItsMessageAndEnds()
        Dim shown As Tuple(Of String, Integer) = StartupMessage("no-such.fdb", template, "1")
        Assert.Contains("データベースファイルが見つかりませんでした。", shown.Item1)
        Assert.Equal(0, shown.Item2)
        ' The database path now exists, so the check reaches the missing template.
        shown = StartupMessage(schema, "no-such.xlsx", "1")
        Assert.Contains("帳票（エクセル）ファイルが見つかりませんでした。", shown.Item1)
        Assert.Equal(0, shown.Item2)
    End Sub

    <Fact>
    Public Sub UnreachableDatabaseShowsTheConnectionFailureAndEnds()
        ' Both files exist, so the failure comes from connecting to schema.sql as a database.
        Dim shown As Tuple(Of String, Integer) = StartupMessage(schema, template, "1")
        Assert.Contains("データベースの接続に失敗しました。", shown.Item1)
        Assert.Equal(0, shown.Item2)
    End Sub

End Class
