' Stand-in for the report library's XlsxReport, which no registry serves: it fills the template
' .xlsx through ClosedXML. Only the members that FormMain calls.
Imports ClosedXML.Excel

Namespace AdvanceSoftware.VBReport7.Xlsx

    Public Class XlsxReport
        Implements IDisposable

        Public Property ExcelMode As Boolean
        ''' <summary>The template .xlsx.</summary>
        Public Property FileName As String
        Public ReadOnly Property Report As ReportControl
        Public ReadOnly Property Page As PageControl
        ''' <summary>The workbook of ended pages, shown by the preview.</summary>
        Public Property Document As XLWorkbook

        Friend Template As XLWorkbook
        ''' <summary>Marker text to its cell on the open page, as the template holds them.</summary>
        Friend Markers As New Dictionary(Of String, IXLCell)

        Public Sub New()
            Report = New ReportControl(Me)
            Page = New PageControl(Me)
        End Sub

        ''' <summary>The cell x columns right and y rows down from the open page's marker cell.</summary>
        Public Function Cell(ByVal marker As String, Optional ByVal x As Integer = 0, Optional ByVal y As Integer = 0) As CellControl
            Return New CellControl(Markers(marker).CellRight(x).CellBelow(y))
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If Template IsNot Nothing Then Template.Dispose()
            If Document IsNot Nothing Then Document.Dispose()
        End Sub

    End Class

    Public Class ReportControl
        Private ReadOnly owner As XlsxReport

        Friend Sub New(ByVal owner As XlsxReport)
            Me.owner = owner
        End Sub

        Public Sub Start()
            owner.Document = New XLWorkbook()
        End Sub

        ''' <summary>Opens the template named by FileName.</summary>
        Public Sub File()
            owner.Template = New XLWorkbook(owner.FileName)
        End Sub

        ''' <summary>Nothing left to do: each page joins Document as it ends.</summary>
        Public Sub [End]()
        End Sub
    End Class

    Public Class PageControl
        Private ReadOnly owner As XlsxReport
        Private sheet As IXLWorksheet

        Public Property TotalCount As Integer

        Friend Sub New(ByVal owner As XlsxReport)
            Me.owner = owner
        End Sub

        ''' <summary>Begins a page as a copy of the template's sheet; an open page is dropped.</summary>
        Public Sub Start(ByVal sheetName As String, ByVal pageNo As String)
            If sheet IsNot Nothing Then sheet.Delete()
            sheet = owner.Template.Worksheet(sheetName).CopyTo(owner.Document, "Page" & (owner.Document.Worksheets.Count + 1).ToString)
            owner.Markers.Clear()
            For Each c As IXLCell In sheet.CellsUsed()
                Dim text As String = c.GetString()
                If text.StartsWith("**") AndAlso Not owner.Markers.ContainsKey(text) Then owner.Markers.Add(text, c)
            Next
        End Sub

        ''' <summary>A name that another page has already gets a suffix, e.g. " (2)".</summary>
        Public Property Name As String
            Get
                Return sheet.Name
            End Get
            Set(ByVal value As String)
                Dim unique As String = value
                Dim n As Integer = 1
                While owner.Document.Worksheets.Any(Function(w) w IsNot sheet AndAlso w.Name = unique)
                    n += 1
                    unique = value & " (" & n.ToString & ")"
                End While
                sheet.Name = unique
            End Set
        End Property

        ''' <summary>Clears the markers left unfilled and counts the page.</summary>
        Public Sub [End]()
            If sheet Is Nothing Then Exit Sub
            For Each c As IXLCell In owner.Markers.Values
                If c.GetString().StartsWith("**") Then c.Clear(XLClearOptions.Contents)
            Next
            sheet = Nothing
            TotalCount += 1
        End Sub
    End Class

    Public Class CellControl
        Private ReadOnly target As IXLCell

        Friend Sub New(ByVal target As IXLCell)
            Me.target = target
        End Sub

        ''' <summary>Text stays text (an item code such as "0001" too), numbers stay numbers.</summary>
        Public WriteOnly Property Value As Object
            Set(ByVal v As Object)
                target.SetValue(v)
            End Set
        End Property

        ''' <summary>The cell's attributes: here the cell itself, which holds its format.</summary>
        Public ReadOnly Property Attr As CellControl
            Get
                Return Me
            End Get
        End Property

        Public WriteOnly Property Format As String
            Set(ByVal v As String)
                target.Style.NumberFormat.Format = v
            End Set
        End Property
    End Class

End Namespace
