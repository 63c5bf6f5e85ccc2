Public Class Form1

    ' Lists the station files of the weather folder under the current folder.
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        For Each station As String In IO.Directory.GetFiles(CurDir() & "\weather")
            ListBox7.Items.Add(IO.Path.GetFileName(station))
        Next
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        analyze_weather.Main()
    End Sub

End Class
