Imports Xunit

''' <summary>Both print modes through FormMain, read from the preview that opens.</summary>
Public Class PrintJobTests

    ''' <summary>
    ''' Seeds the master rows every test needs: staff 'T1', which each contract from
    ''' TestDatabase.Contract refers to and which the list shows as 鈴木; maker 1; and items 1 to 13
    ''' with codes "I" plus two digits, so item 1 is "I01".
    ''' </summary>
    Private Shared Sub Masters(ByVal db As TestDatabase)
        db.Execute("INSERT INTO M_TANTOU VALUES ('T1', '鈴木')")
        db.Execute("INSERT INTO M_MAKER VALUES (1, 'メーカーA')")
        For i As Integer = 1 To 13
            db.Execute("INSERT INTO M_ITEM VALUES (@p0, @p1, @p2, 1)", i, "I" & i.ToString("00"), "商品" & i.ToString)
        Next
    End Sub

    ''' <summary>
    ''' Reads each address in the given order, so one Assert.Equal can check a whole row; an address
    ''' the grid lacks reads as "".
    ''' </summary>
    Private Shared Function Texts(ByVal page As PreviewPage, ByVal ParamArray addresses As String()) As String()
        Return addresses.Select(Function(a) page(a)).ToArray()
    End Function

    <Fact>
    Public Sub NoticeHasPagesPerCustomerWithContinuationAndCoPayment()
        Using db As New TestDatabase
            Masters(db)
            db.Customer(1, "山田", "太郎", "ヤマダ", "タロウ", 1, "123-4567")
            db.Contract(10, "191001001", 1)
            For i As Integer = 1 To 13
                ' Tax kind is (i Mod 3)+1: item 1 gets 2 (非課税), item 2 gets 3 (内税), item 3 gets 1
                ' (課税). Item 2 has history type 3, shown as 中止, and item 3 has type 4. Prices are
                ' 1000*i+5, so item 1 is 1,005 and the 13 items total 91,065.
                db.Detail(10, i, i, (i Mod 3) + 1, 1000 * i + 5, If(i = 2, 3, If(i = 3, 4, 1)))
            Next
            ' Two coverage rows: the continuation page's 1割 matches the 20190101 row (90), not the
            ' 20180101 row (80).
            db.Execute("INSERT INTO R_KAIGO_HISTORY VALUES (1, 20190101, 90)")
            db.Execute("INSERT INTO R_KAIGO_HISTORY VALUES (1, 20180101, 80)")
            db.Customer(2, "佐藤", "花子", "サトウ", "ハナコ", 2, Nothing)
            db.Contract(20, "180101001", 2)
            db.Detail(20, 21, 1, 1, 8000, 1)
            ' A customer with the same reading whose contract lies between customer 2's two contracts.
            db.Customer(3, "佐藤", "華子", "サトウ", "ハナコ", 2, Nothing)
            db.Contract(30, "180101001", 3)
            db.Detail(30, 31, 3, 1, 500, 1)
            db.Contract(40, "180101001", 2)
            db.Detail(40, 41, 2, 1, 700, 1)

            ' The test expects customer 2's contracts 20 and 40 on one page (I01, I02), customer 3
            ' on its own page, and a duplicate page name suffixed " (2)".
            Dim pages As List(Of PreviewPage) = RunFormMain(db.File, "1")
            Assert.Equal({"佐藤 花子", "佐藤 華子", "山田 太郎", "山田 太郎 (2)"}, pages.Select(Function(p) p.Name))
            ' Customer 2 has no postal code, so B5 is empty, and no coverage row, so B23 and B24
            ' show the dashes.
            Assert.Equal({"サトウ ハナコ", "佐藤 花子", "", "住所1-2", "住所2-2", "I01", "I02", "（ －－－ ）", "（ －－－ ）"}, Texts(pages(0), "B3", "B4", "B5", "B6", "B7", "A10", "A11", "B23", "B24"))

            Dim first As PreviewPage = pages(2)
            Assert.Equal("〒123-4567", first("B5"))
            Assert.Equal({"I01", "商品1", "メーカーA", "1", "1,005", "非課税", ""}, Texts(first, "A10", "B10", "C10", "D10", "E10", "F10", "G10"))
            Assert.Equal({"I02", "内税", "中止"}, Texts(first, "A11", "F11", "G11"))
            Assert.Equal({"I03", "課税", ""}, Texts(first, "A12", "F12", "G12"))
            ' Rows 10 to 21 hold twelve items, so I12 is the last on the first page and its
            ' co-payment cells stay empty.
            Assert.Equal({"I12", ""}, Texts(first, "A21", "B23"))

            ' The continuation page repeats the header and takes the 13th item and the co-payment:
            ' 90 percent covered is 1割 of the items' total 91,065 less its ones digit.
            Assert.Equal({"ヤマダ タロウ", "山田 太郎", "〒123-4567", "I13", "", "（　 １ 割 ）", "（ 9,106 円 ）"},
                         Texts(pages(3), "B3", "B4", "B5", "A10", "A11", "B23", "B24"))
        End Using
    End Sub

    <Fact>
    Public Sub CoPaymentOfNoneAndOfFullCoverIsZero()
        Using db As New TestDatabase
            Masters(db)
            For id As Integer = 1 To 2
                db.Customer(id, "客" & id.ToString, "様", "キャク" & id.ToString, "サマ", 1, "100-0001")
                db.Contract(id, "191001001", id)
                db.Detail(id, id, 1, 1, 5000, 1)
            Next
            ' Coverage 0 and coverage 100 are both expected to print zero tenths and zero yen.
            db.Execute("INSERT INTO R_KAIGO_HISTORY VALUES (1, 20190101, 0)")
            db.Execute("INSERT INTO R_KAIGO_HISTORY VALUES (2, 20190101, 100)")

            For Each page As PreviewPage In RunFormMain(db.File, "1")
                Assert.Equal({"（　 ０ 割 ）", "（ ０ 円 ）"}, Texts(page, "B23", "B24"))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub ListHasTwoRowsPerCustomerAndThirtyCustomersAPage()
        Using db As New TestDatabase
            Masters(db)
            db.Customer(1, "山田", "一郎", "ア", "イチ", 1, Nothing)
            db.Contract(10, "191001001", 1)
            db.Detail(10, 1, 1, 1, 1000, 1)
            db.Detail(10, 2, 2, 1, 2000, 4)
            db.Detail(10, 3, 3, 1, 500, 3)
            ' Work rows for customer 1 have prices 7000, 3000 and 1500 with types 1, 4 and 3. F4
            ' 10,000 is 7,000+3,000 and G4 1,500 is the type-3 row; F5 3,000 is the current
            ' 1,000+2,000 and G5 500 the current type-3 detail.
            db.Execute("INSERT INTO W_KEIYAKU VALUES (100, 1)")
            For Each w As Integer() In {({1, 7000, 1}), ({2, 3000, 4}), ({3, 1500, 3})}
                db.Execute("INSERT INTO W_KEIYAKU_MEISAI VALUES (100, @p0, @p1)", w(0), w(1))
                db.Execute("INSERT INTO W_KEIYAKU_HISTORY VALUES (100, @p0, @p1)", w(0), w(2))
            Next
            ' Customers 2 to 31 make 31 in all. At two rows each from row 4, the 30th starts at
            ' A62 and the 31st opens page 2, where F5 is 100*31 = 3,100.
            For id As Integer = 2 To 31
                db.Customer(id, "利用者", id.ToString, "イ" & id.ToString("00"), "カナ", 2, Nothing)
                db.Contract(10 + id, "180101001", id)
                db.Detail(10 + id, 10 + id, 1, 1, 100 * id, 1)
            Next

            Dim pages As List(Of PreviewPage) = RunFormMain(db.File, "2")
            Assert.Equal({"改定利用者一覧", "改定利用者一覧 (2)"}, pages.Select(Function(p) p.Name))
            Assert.Equal({"1", "ア イチ", "男", "鈴木", "191001001", "10,000", "1,500"}, Texts(pages(0), "A4", "B4", "C4", "D4", "E4", "F4", "G4"))
            Assert.Equal({"山田 一郎", "3", "3,000", "500"}, Texts(pages(0), "B5", "E5", "F5", "G5"))
            Assert.Equal({"2", "女", "", "", "1", "200", "0"}, Texts(pages(0), "A6", "C6", "E6", "F6", "E7", "F7", "G7"))
            Assert.Equal("30", pages(0)("A62"))
            Assert.Equal({"31", "1", "3,100", ""}, Texts(pages(1), "A4", "E5", "F5", "A6"))
        End Using
    End Sub

    <Fact>
    Public Sub ClosingWhileTheNoticeIsPreparedOpensNoPreview()
        Using db As New TestDatabase
            Masters(db)
            For id As Integer = 1 To 5
                db.Customer(id, "客" & id.ToString, "様", "キャク" & id.ToString, "サマ", 1, Nothing)
                db.Contract(id, "191001001", id)
                db.Detail(id, id, 1, 1, 1000, 1)
            Next

            ' Nothing is returned when no preview opens, so the close must stop the job before a
            ' preview shows.
            Assert.Null(RunFormMain(db.File, "1", closeWhilePreparing:=True))
        End Using
    End Sub

End Class
