' Splits a PDF into one single-page PDF file per page, using iTextSharp to import each page and
' redraw it. Files come either as command-line arguments at load, after which the form closes, or
' by dragging them onto the form. Both paths split a full path into folder, base name and
' extension and pass them to SplitPDF, which writes the pages into a subfolder named after the
' source file.
Imports iTextSharp.text.pdf
Imports iTextSharp.text

Public Class Form1
    ''' <summary>
    ''' PDFページ分割処理
    ''' </summary>
    ''' <param name="sParentName">分割するPDFファイルの場所</param>
    ''' <param name="sFileName">PDFファイルのベース</param>
    ''' <param name="sExtension">拡張子</param>
    Public Sub SplitPDF(ByVal sParentName As String, ByVal sFileName As String, ByVal sExtension As String)

        ' Declared outside Try so Finally can release the reader and the current stream when an
        ' exception stops the loop part-way.
        Dim reader As iTextSharp.text.pdf.PdfReader = Nothing
        Dim output As System.IO.FileStream = Nothing
        Try
            '元のPDF
            Dim pdfFileName = sParentName & "\" & sFileName & sExtension
            reader = New iTextSharp.text.pdf.PdfReader(pdfFileName)
            Dim cb As iTextSharp.text.pdf.PdfContentByte
            Dim doc As iTextSharp.text.Document
            Dim page As iTextSharp.text.pdf.PdfImportedPage
            Dim pAll As Integer = reader.NumberOfPages

            '1ページは不可
            If pAll < 2 Then
                MsgBox("PDFが1ページなので、分割する必要ありません。")
                Return
            End If

            For pages As Integer = 1 To pAll
                Dim rotation As Integer
                Dim pageWidth As Integer
                Dim pageHeight As Integer
                doc = New iTextSharp.text.Document()
                Dim OutputFolder As String = sParentName & "\" & sFileName
                If Not System.IO.File.Exists(OutputFolder) Then
                    System.IO.Directory.CreateDirectory(OutputFolder)
                End If
                output = New System.IO.FileStream(OutputFolder & "\" & sFileName & "_" & pages & sExtension, System.IO.FileMode.Create)
                Dim wr As PdfWriter = iTextSharp.text.pdf.PdfWriter.GetInstance(doc, output)
                doc.Open()
                cb = wr.DirectContent
                doc.SetPageSize(reader.GetPageSizeWithRotation(1))
                doc.NewPage()
                ' SetPageSize takes effect at the next NewPage, so the page receiving the import
                ' gets the source page's size with its rotation applied.
                doc.SetPageSize(reader.GetPageSizeWithRotation(pages))
                doc.NewPage()
                page = wr.GetImportedPage(reader, pages)
                rotation = reader.GetPageRotation(pages)
                pageWidth = CInt(reader.GetPageSizeWithRotation(pages).Width)
                pageHeight = CInt(reader.GetPageSizeWithRotation(pages).Height)
                ' The matrix (a, b, c, d, e, f) maps (x, y) to (a*x + c*y + e, b*x + d*y + f) to
                ' undo the source rotation; at 90 degrees a point (x, y) lands at (y, pageHeight -
                ' x).
                If rotation = 0 Then
                    cb.AddTemplate(page, 1.0F, 0, 0, 1.0F, 0, 0)
                ElseIf rotation = 90 Then
                    cb.AddTemplate(page, 0, -1.0F, 1.0F, 0, 0, pageHeight)
                ElseIf rotation = 180 Then
                    cb.AddTemplate(page, -1.0F, 0, 0, -1.0F, pageWidth, pageHeight)
                ElseIf rotation = 270 Then
                    cb.AddTemplate(page, 0, 1.0F, -1.0F, 0, pageWidth, 0)
                End If
                doc.Close()
                output.Close()
            Next
        Catch ex As Exception
            ' Pages already written before the error stay on disk.
            MsgBox(ex.Source & vbCrLf & ex.Message)
        Finally
            If output IsNot Nothing Then output.Close()
            If reader IsNot Nothing Then reader.Close()
        End Try
    End Sub

    Private Sub Form1_DragEnter(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles Me.DragEnter
        ' Copy is allowed only when every dropped path is an existing file, so a drop that
        ' includes a folder is refused.
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            'ファイル名の配列を取得
            Dim fileName As String() = CType(e.Data.GetData(DataFormats.FileDrop), String())
            'すべてのファイルが存在するか調べる
            Dim f As String
            For Each f In fileName
                If Not System.IO.File.Exists(f) Then
                    Return
                End If
            Next
            e.Effect = DragDropEffects.Copy
        End If
    End Sub

    Private Sub Form1_DragDrop(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles Me.DragDrop
        'ファイル名の配列を取得
        Dim fileName As String() = CType(e.Data.GetData(DataFormats.FileDrop), String())
        Dim path As String
        Dim fileNameOnly As String
        Dim extName As String
        Dim folderName As String
        ' SplitPDF catches its own errors, so a file it cannot read does not stop the remaining
        ' files.
        For Each path In fileName
            folderName = System.IO.Path.GetDirectoryName(path)
            fileNameOnly = System.IO.Path.GetFileNameWithoutExtension(path)
            extName = System.IO.Path.GetExtension(path)
            SplitPDF(folderName, fileNameOnly, extName)
        Next
    End Sub

    Private Sub Form1_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Dim cmds As String() = System.Environment.GetCommandLineArgs()
        Dim path As String
        Dim fileNameOnly As String
        Dim extName As String
        Dim folderName As String
        If cmds.Length > 1 Then
            ' Index 0 holds the program's own path, so arguments start at 1.
            For i As Integer = 1 To cmds.Length - 1
                path = cmds(i)
                If System.IO.File.Exists(path) Then
                    folderName = System.IO.Path.GetDirectoryName(path)
                    fileNameOnly = System.IO.Path.GetFileNameWithoutExtension(path)
                    extName = System.IO.Path.GetExtension(path)
                    SplitPDF(folderName, fileNameOnly, extName)
                End If
            Next
            ' An argument-driven run ends once every file is processed; with no arguments the form
            ' stays open for drag and drop.
            Me.Close()
        End If

    End Sub
End Class
