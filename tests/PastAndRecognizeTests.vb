''' <summary>
''' Clicks "Past and Recognize!" on Form1 and reads the message it shows, with a DIB on the
''' clipboard, with one the engine cannot read and without one. The tests share the clipboard, so
''' they stay in one class.
''' </summary>
Public Class PastAndRecognizeTests

    ' Creates and shows Form1, clicks its button and answers the text of the message box the click
    ' opens. Under Mono the box is a modal MessageBoxForm; a timer started before the click reads
    ' its text and closes it.
    Private Shared Function ClickAndReadMessage() As String
        Dim message As String = Nothing
        Dim form As New WindowsApplication1.Form1()
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick,
            Sub()
                Dim box As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.GetType().Name = "MessageBoxForm")
                If box IsNot Nothing Then
                    timer.Stop()
                    message = CStr(box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box))
                    box.Close()
                End If
            End Sub
        form.Show()
        timer.Start()
        CType(form.Controls("Button1"), Button).PerformClick()
        timer.Dispose()
        form.Close()
        Return message
    End Function

    ' A packed DIB of 600 by 250 pixels at 100 dpi, 24 bits per pixel, white with dark rows 50 to
    ' 59 and 150 to 154 (counted from the top).
    Private Shared Function StreakedDib() As Byte()
        Dim width As Integer = 600, height As Integer = 250, stride As Integer = 1800
        Dim dib As New IO.MemoryStream()
        Dim writer As New IO.BinaryWriter(dib)
        For Each value As Integer In {40, width, height, &H180001, 0, stride * height, 3937, 3937, 0, 0}
            writer.Write(value)
        Next
        For y As Integer = height - 1 To 0 Step -1
            Dim shade As Byte = If((y >= 50 And y < 60) Or (y >= 150 And y < 155), CByte(0), CByte(255))
            writer.Write(Enumerable.Repeat(shade, stride).ToArray())
        Next
        Return dib.ToArray()
    End Function

    ' Puts a packed DIB on the clipboard with xclip, under the target Windows Forms reads as a DIB.
    Private Shared Sub PutDibOnClipboard(dib As Byte())
        Dim file As String = IO.Path.GetTempFileName()
        IO.File.WriteAllBytes(file, dib)
        Process.Start("xclip", "-selection clipboard -t PIXMAP -i " + file).WaitForExit()
        Dim waited As Integer = 0
        While Not Clipboard.ContainsData(DataFormats.Dib) And waited < 5000
            Threading.Thread.Sleep(100)
            waited += 100
        End While
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub ShowsFlagsAndMeasuresOfTheDibOnTheClipboard()
        PutDibOnClipboard(StreakedDib())

        Dim message As String = ClickAndReadMessage()

        Assert.Contains("*** FLAGS ***", message)
        Assert.Contains("Horizontal streaks = 1" + Chr(13), message)
        Assert.Contains("*** MEASURES ***", message)
        Assert.Contains("Width (pixels) = 600" + Chr(13), message)
        Assert.Contains("Dark row bands = 2" + Chr(13) + "Dark row band 1 first row = 50" + Chr(13), message)
        Assert.Contains("Dark row band 2 first row = 150" + Chr(13), message)
        Assert.Contains("Dark row band 2 dark pixels per thousand = 1000" + Chr(13) + "Dark column bands = 0" + Chr(13), message)
    End Sub

    <Fact>
    Public Sub SaysSoWhenTheEngineCannotAssessTheDib()
        Dim dib As Byte() = StreakedDib()
        dib(14) = 16 ' 16 bits per pixel, which the engine does not read
        PutDibOnClipboard(dib)

        Assert.Equal("Unable to assess DIB from clipboard, error -1", ClickAndReadMessage())
    End Sub

    <Fact>
    Public Sub SaysSoWhenNoDibIsOnTheClipboard()
        Clipboard.SetText("no picture")

        Assert.Equal("Unable to paste DIB from clipboard", ClickAndReadMessage())
    End Sub
End Class
