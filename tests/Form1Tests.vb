''' <summary>
''' Checks that Form1 splits each page of a PDF into its own file, both from command-line arguments
''' in a separate mono process and from a simulated drag and drop through DropForm. Each test writes
''' its PDFs into a fresh temporary folder with MakePdf, so tests share no files, and then reads the
''' output back with iText.
''' </summary>
Public Class Form1Tests
    <Fact>
    Sub CommandLineSplitsEachExistingFileAndCloses()
        Dim folder = NewFolder()
        Dim a = MakePdf(folder, "a", PageSize.A4, PageSize.A5, PageSize.LETTER)
        Dim b = MakePdf(folder, "b", PageSize.A4, PageSize.A4)
        ' Runs the built assembly under mono with three quoted arguments, the middle one a path
        ' that does not exist.
        Dim start As New ProcessStartInfo("mono", """" & New Uri(GetType(Form1).Assembly.CodeBase).LocalPath & """ """ & a & """ """ & Path.Combine(folder, "missing.pdf") & """ """ & b & """") With {.UseShellExecute = False}
        Using program = Process.Start(start)
            ' WaitForExit returns False if the process is still running after 60 seconds, so the
            ' program must exit once its arguments are handled.
            Assert.True(program.WaitForExit(60000), "the program did not close by itself")
        End Using
        AssertSplit(a, 3)
        AssertSplit(b, 2)
        Assert.False(Directory.Exists(Path.Combine(folder, "missing")))
    End Sub

    <Fact>
    Sub DropSplitsFilesAndRefusesAFolder()
        Dim folder = NewFolder()
        Dim pdf = MakePdf(folder, "dropped", PageSize.A4, PageSize.A4, PageSize.A4)
        Using form As New DropForm()
            ' A folder among the dropped paths makes DragEnter refuse the whole drop, so even the
            ' valid PDF is not split.
            Assert.Equal(DragDropEffects.None, form.Drop(pdf, NewFolder()))
            Assert.False(Directory.Exists(Path.Combine(folder, "dropped")))
            Assert.Equal(DragDropEffects.Copy, form.Drop(pdf))
        End Using
        AssertSplit(pdf, 3)
    End Sub

    <Fact>
    Sub EachPageKeepsItsSizeAndRotation()
        Dim folder = NewFolder()
        ' Each Rotate call adds a quarter turn and swaps width and height, giving a portrait page
        ' at 0, 90, 180 and 270 degrees.
        Dim pages = {New Rectangle(300, 500), New Rectangle(500, 300), New Rectangle(300, 500).Rotate(),
                     New Rectangle(300, 500).Rotate().Rotate(), New Rectangle(300, 500).Rotate().Rotate().Rotate()}
        Dim pdf = MakePdf(folder, "sizes", pages)
        Using form As New DropForm()
            form.Drop(pdf)
        End Using
        Dim original As New PdfReader(pdf)
        For i = 1 To pages.Length
            ' Page i of the source must come out alone, as page 1 of sizes_i.pdf.
            Dim page As New PdfReader(Path.Combine(folder, "sizes", "sizes_" & i & ".pdf"))
            Assert.Equal(original.GetPageRotation(i), page.GetPageRotation(1))
            Assert.Equal(original.GetPageSizeWithRotation(i).Width, page.GetPageSizeWithRotation(1).Width)
            Assert.Equal(original.GetPageSizeWithRotation(i).Height, page.GetPageSizeWithRotation(1).Height)
        Next
    End Sub

    <Fact>
    Sub OnePageIsNotSplit()
        Dim folder = NewFolder()
        Dim pdf = MakePdf(folder, "single", PageSize.A4)
        Using form As New DropForm()
            form.Drop(pdf)
            Assert.Equal({"PDFが1ページなので、分割する必要ありません。"}, form.Messages)
        End Using
        Assert.False(Directory.Exists(Path.Combine(folder, "single")))
    End Sub

    <Fact>
    Sub UnreadableFileShowsErrorAndOthersGoOn()
        Dim folder = NewFolder()
        Dim bad = Path.Combine(folder, "bad.pdf")
        File.WriteAllText(bad, "not a PDF")
        Dim good = MakePdf(folder, "good", PageSize.A4, PageSize.A4)
        Using form As New DropForm()
            form.Drop(bad, good)
            ' Only the unreadable file reports an error, and the good file is still split.
            Assert.Single(form.Messages)
        End Using
        AssertSplit(good, 2)
    End Sub
End Class
