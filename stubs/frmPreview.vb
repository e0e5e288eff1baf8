' Stand-in for the report library's print preview, which no registry serves: no rendering engine,
' each page of the document is shown in a tab as a read-only grid of its cells' formatted text.
Imports ClosedXML.Excel

Namespace PPLib

    Public Class frmPreview
        Inherits Form

        Public ReadOnly ViewerControl1 As New ViewerControl
        Public Property DocumentTitle As String
        Public Property TotalPage As Integer
        Public Property EnableSave As Boolean
        Private ReadOnly btnSave As New Button With {.Text = "保存", .Dock = DockStyle.Top}

        Public Sub New()
            ClientSize = New Drawing.Size(900, 600)
            ViewerControl1.Dock = DockStyle.Fill
            Controls.Add(ViewerControl1)
            Controls.Add(btnSave)
            AddHandler btnSave.Click, AddressOf Save
        End Sub

        Protected Overrides Sub OnLoad(ByVal e As EventArgs)
            Text = DocumentTitle & " (" & TotalPage.ToString & " ページ)"
            btnSave.Visible = EnableSave
            MyBase.OnLoad(e)
        End Sub

        ''' <summary>Writes the document as .xlsx to the path picked in a SaveFileDialog.</summary>
        Private Sub Save(ByVal sender As Object, ByVal e As EventArgs)
            Using dlg As New SaveFileDialog With {.Filter = "Excel (*.xlsx)|*.xlsx", .FileName = DocumentTitle & ".xlsx"}
                If dlg.ShowDialog(Me) = DialogResult.OK Then ViewerControl1.Document.SaveAs(dlg.FileName)
            End Using
        End Sub

    End Class

    Public Class ViewerControl
        Inherits TabControl

        Private doc As XLWorkbook

        Public Sub Clear()
            TabPages.Clear()
            doc = Nothing
        End Sub

        Public Property Document As XLWorkbook
            Get
                Return doc
            End Get
            Set(ByVal value As XLWorkbook)
                Clear()
                doc = value
                For Each sheet As IXLWorksheet In doc.Worksheets
                    Dim grid As New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False, .RowHeadersVisible = False}
                    Dim used As IXLRange = sheet.RangeUsed()
                    If used IsNot Nothing Then
                        grid.ColumnCount = used.LastColumn().ColumnNumber()
                        Dim page As IXLWorksheet = sheet
                        For r As Integer = 1 To used.LastRow().RowNumber()
                            Dim row As Integer = r
                            grid.Rows.Add(Enumerable.Range(1, grid.ColumnCount).Select(Function(c) Shown(page.Cell(row, c))).ToArray())
                        Next
                    End If
                    Dim tab As New TabPage(sheet.Name)
                    tab.Controls.Add(grid)
                    TabPages.Add(tab)
                Next
            End Set
        End Property

        ''' <summary>
        ''' A number with a format is formatted here: ClosedXML 0.95.4 calls a method that the served
        ''' ExcelNumberFormat no longer has, and shows such a number unformatted.
        ''' </summary>
        Private Shared Function Shown(ByVal cell As IXLCell) As String
            If cell.DataType = XLDataType.Number AndAlso cell.Style.NumberFormat.Format <> "" Then
                Return New ExcelNumberFormat.NumberFormat(cell.Style.NumberFormat.Format).Format(cell.GetDouble(), Globalization.CultureInfo.InvariantCulture)
            End If
            Return cell.GetFormattedString()
        End Function

    End Class

End Namespace
