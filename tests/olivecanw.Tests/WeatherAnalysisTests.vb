Imports ClosedXML.Excel

''' <summary>
''' Fills the default instance of Form1 in a copy of data/, runs analyze_weather.Main as the button
''' does, and reads back the workbook written under weather_analysis\.
''' </summary>
Public Class WeatherAnalysisTests

    ''' <summary>Daily (year, day of year, rain, mean temperature, tmin) of the station file.</summary>
    Private Shared Function Station(folder As String) As List(Of Tuple(Of Integer, Integer, Double, Double, Double))
        Return File.ReadAllLines(Path.Combine(folder, "weather", "example_station.csv")).Skip(1).Select(Function(l)
                                                                                                          Dim v = l.Split(","c)
                                                                                                          Dim d = Date.Parse(v(0), Globalization.CultureInfo.InvariantCulture)
                                                                                                          Return Tuple.Create(d.Year, d.DayOfYear, Val(v(4)), (Val(v(2)) + Val(v(3))) / 2, Val(v(3)))
                                                                                                      End Function).ToList()
    End Function

    <Fact>
    Public Sub Button_job_writes_the_five_sheets_from_the_station_data()
        Dim work = Path.Combine(Path.GetTempPath(), "olivecanw_" & Guid.NewGuid().ToString("N"))
        For Each part In {"weather", "other_files"}
            Directory.CreateDirectory(Path.Combine(work, part))
            For Each f In Directory.GetFiles(Path.Combine(SampleRun.DataFolder(), part))
                File.Copy(f, Path.Combine(work, part, Path.GetFileName(f)))
            Next
        Next
        Dim previous = Directory.GetCurrentDirectory()
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        Directory.SetCurrentDirectory(work)
        ' A culture with comma decimals: the station's period decimals and the probabilities must keep their value.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("es-ES")
        Try
            Dim form = olivecan_w.My.MyProject.Forms.Form1
            form.Show()
            Assert.Contains("example_station.csv", form.ListBox7.Items.Cast(Of Object)().Select(Function(x) x.ToString()))
            form.ListBox7.SelectedItem = "example_station.csv"
            form.lati_nad.Value = 37.8D
            form.alti_nad.Value = 200
            olivecan_w.analyze_weather.Main()
            form.Close()
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
            Directory.SetCurrentDirectory(previous)
        End Try

        Dim days = Station(work)
        Dim years = days.Select(Function(d) d.Item1).Distinct().OrderBy(Function(y) y).ToList()
        Using book As New XLWorkbook(Path.Combine(work, "weather_analysis", "example_station_out.xlsx"))
            ' Frost onset and end classes for the three bands (0, -2 and -4 C): dates as day/month text, onset
            ' probabilities rising and end probabilities falling, both up to the share of seasons with frost. The
            ' final year starts no season.
            Dim frost = book.Worksheet("frostout")
            Dim seasons_below_4 = Enumerable.Range(0, years.Count - 1).Count(Function(i) days.Any(Function(d) d.Item5 <= -4 AndAlso
                ((d.Item1 = years(i) AndAlso d.Item2 >= 235) Or (d.Item1 = years(i) + 1 AndAlso d.Item2 < 235))))
            Assert.InRange(frost.Cell(15, 10).GetDouble(), 99.6 * seasons_below_4 / (years.Count - 1), 99.7 * seasons_below_4 / (years.Count - 1))
            For b = 0 To 2
                Dim band = b
                Dim onset = Enumerable.Range(6, 10).Select(Function(r) frost.Cell(r, 2 + 4 * band).GetDouble()).ToList()
                Dim ending = Enumerable.Range(6, 10).Select(Function(r) frost.Cell(r, 4 + 4 * band).GetDouble()).ToList()
                For r = 6 To 15
                    Assert.Equal(XLDataType.Text, frost.Cell(r, 1 + 4 * band).DataType)
                    Assert.Matches("^ \d+/ \d+$", frost.Cell(r, 1 + 4 * band).GetString())
                Next
                For i = 1 To 9
                    Assert.True(onset(i) >= onset(i - 1) And ending(i) <= ending(i - 1))
                Next
                Assert.True(onset(9) > 10 And Math.Abs(ending(0) - onset(9)) < 0.01)
            Next

            ' Risk of minima from -30 to 0 C over 10, 20 and 30 seasons.
            Dim tmin = book.Worksheet("graf_tmin")
            For r = 6 To 36
                Assert.Equal(-30 + r - 6, tmin.Cell(r, 1).GetDouble())
                Assert.InRange(tmin.Cell(r, 2).GetDouble(), 0, 1)
                Assert.True(tmin.Cell(r, 4).GetDouble() >= tmin.Cell(r, 2).GetDouble())
            Next
            Assert.True(tmin.Cell(36, 2).GetDouble() > tmin.Cell(6, 2).GetDouble())

            ' Weekly sheets: 52 weeks keyed by their middle day.
            Dim et0 = book.Worksheet("graf_et0")
            Dim rain = book.Worksheet("graf_pre_week")
            Dim temperature = book.Worksheet("graf_temperature")
            For w = 1 To 52
                For Each sheet In {et0, rain, temperature}
                    Assert.Equal(4 + (w - 1) * 7, sheet.Cell(w + 5, 1).GetDouble())
                Next
                Dim week = w
                Dim in_week = days.Where(Function(d) d.Item2 > (week - 1) * 7 And d.Item2 <= week * 7).ToList()
                ' Days with ET0 at or below 0 leave the temperature mean: none from March to October.
                Dim margin = If(w >= 12 And w <= 44, 0.05, 1.0)
                Assert.InRange(temperature.Cell(w + 5, 2).GetDouble(), in_week.Average(Function(d) d.Item4) - margin, in_week.Average(Function(d) d.Item4) + margin)
                ' Rain deciles: decile k is the Int(k / 10 * years)-th smallest weekly total, at least the first.
                Dim totals = years.Select(Function(y) in_week.Where(Function(d) d.Item1 = y).Sum(Function(d) d.Item3)).OrderBy(Function(x) x).ToList()
                For k = 1 To 9
                    Dim idx = Int(k / 10 * years.Count)
                    Dim expected = totals(Math.Max(idx, 1) - 1)
                    Assert.InRange(rain.Cell(w + 5, 1 + k).GetDouble(), expected - 0.01, expected + 0.01)
                Next
            Next
            Assert.True(et0.Cell(5 + 28, 2).GetDouble() > 3 * et0.Cell(6, 2).GetDouble())
            Assert.True(et0.Cell(6, 3).GetDouble() > 0)
        End Using
    End Sub

    <Fact>
    Public Sub ET0_rises_slower_with_radiation_while_the_sky_clears()
        ' Between a quarter and three quarters of the extraterrestrial radiation the cloud factor of the net
        ' longwave loss grows with rs, taking back part of the shortwave gain; above three quarters it stays 1.
        olivecan_w.analyze_weather.latitude_deg = 37.8
        olivecan_w.analyze_weather.altitude = 200
        Dim extra = olivecan_w.analyze_weather.RS_EXTRA(37.8, 172)
        Dim et0 = Function(ratio As Single)
                      Dim result As Single
                      olivecan_w.analyze_weather.ET0_PM_FAO(172, 30, 15, ratio * extra, 2, 1.5, result)
                      Return result
                  End Function
        Assert.True(et0(0.6) - et0(0.4) < 0.8 * (et0(1.0) - et0(0.8)))
    End Sub

End Class
