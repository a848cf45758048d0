' Test helpers: makes PDFs in a new temporary folder, checks split output, and drops files on
' Form1 as Windows Forms would, closing and keeping each message box that Form1 shows.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module TestPdfs
    Function NewFolder() As String
        Dim folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    Function MakePdf(folder As String, name As String, ParamArray sizes As Rectangle()) As String
        Dim pdf = Path.Combine(folder, name & ".pdf")
        Dim doc As New Document()
        Using output As New FileStream(pdf, FileMode.Create)
            PdfWriter.GetInstance(doc, output)
            doc.Open()
            For Each size In sizes
                doc.SetPageSize(size)
                doc.NewPage()
                doc.Add(New Paragraph(name))
            Next
            doc.Close()
        End Using
        Return pdf
    End Function

    ' Checks that pdf was split into name/name_1.pdf … name_N.pdf beside it, one page each.
    Sub AssertSplit(pdf As String, pages As Integer)
        Dim name = Path.GetFileNameWithoutExtension(pdf)
        Dim folder = Path.Combine(Path.GetDirectoryName(pdf), name)
        Assert.Equal(pages, Directory.GetFiles(folder).Length)
        For i = 1 To pages
            Assert.Equal(1, New PdfReader(Path.Combine(folder, name & "_" & i & ".pdf")).NumberOfPages)
        Next
    End Sub
End Module

Class DropForm
    Inherits Form1
    Public ReadOnly Messages As New List(Of String)
    Private WithEvents MessageCloser As New Timer With {.Interval = 50}

    ' Raises DragEnter, and DragDrop when DragEnter allows it; returns DragEnter's effect.
    Function Drop(ParamArray paths As String()) As DragDropEffects
        Dim e As New DragEventArgs(New DataObject(DataFormats.FileDrop, paths), 0, 0, 0, DragDropEffects.All, DragDropEffects.None)
        OnDragEnter(e)
        If e.Effect = DragDropEffects.Copy Then
            MessageCloser.Start()
            OnDragDrop(e)
            MessageCloser.Stop()
        End If
        Return e.Effect
    End Function

    Private Sub MessageCloser_Tick(sender As Object, e As EventArgs) Handles MessageCloser.Tick
        For Each box As Form In Application.OpenForms
            ' Mono's message box keeps its text in this field.
            Dim text = box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            If text IsNot Nothing AndAlso box.Visible Then
                Messages.Add(CStr(text.GetValue(box)))
                box.Close()
                Return
            End If
        Next
    End Sub
End Class
