''' <summary>The olive sample of data/, started with no argument: input_options_run.txt. One run serves
''' every class of the "olive" collection.</summary>
<CollectionDefinition("olive")>
Public Class OliveCollection
    Implements ICollectionFixture(Of OliveRun)
End Class

''' <summary>
''' Table adds the "_olive_sample" suffix to a table name and reads it from olive/olive_rainfed of
''' the single shared run.
''' </summary>
Public Class OliveRun
    Public ReadOnly Run As New SampleRun("")
    Public Function Table(name As String) As List(Of String())
        Return Run.Table("olive", "olive_rainfed", name & "_olive_sample")
    End Function
End Class

<Collection("olive")>
Public Class OliveSampleTests
    Private ReadOnly olive As OliveRun

    ''' <summary>
    ''' The fixture is shared with OliveVariantTests, so no test here may change the run's files.
    ''' </summary>
    Public Sub New(fixture As OliveRun)
        olive = fixture
    End Sub

    <Fact>
    Public Sub Run_writes_each_enabled_output_with_a_row_a_day_or_a_year()
        Assert.True(olive.Run.ExitCode = 0, olive.Run.Output)
        ' 2016 is a leap year: 366 + 365 + 365 = 1096 daily rows and 1096 × 24 = 26304 hourly
        ' rows, each count taken after the header row.
        Dim days = 366 + 365 + 365
        Dim expected As New Dictionary(Of String, Integer) From {
            {"output_growth_daily", days}, {"output_water_daily", days}, {"output_phenology_daily", days},
            {"output_soil_water_content", days}, {"output_co2_flux", days}, {"output_hourly", days * 24},
            {"output_growth_annual", 3}, {"output_water_annual", 3}, {"output_ratios_annual", 3}, {"output_carbon_storage", 3}}
        For Each kv In expected
            Dim rows = olive.Table(kv.Key)
            ' Daily tables open with a date column and annual ones with a year column; kv.Key
            ' names the table that fails.
            Assert.True(rows(0)(0) = "date" Or rows(0)(0) = "year", kv.Key)
            Assert.Equal(kv.Value, rows.Count - 1)
        Next
        Assert.Equal({2016.0, 2017.0, 2018.0}, SampleRun.Column(olive.Table("output_growth_annual"), "year"))
        ' The grass output must not be written for this sample.
        Assert.False(File.Exists(Path.Combine(olive.Run.Folder, "out", "olive", "olive_rainfed", "output_grass_daily_olive_sample.csv")))
    End Sub

    <Fact>
    Public Sub Daily_water_has_no_NaN_and_yearly_rain_matches_the_weather_file()
        ' Any cell whose text holds NaN or Infinity fails the check.
        Assert.DoesNotContain(olive.Table("output_water_daily").SelectMany(Function(r) r), Function(x) x.Contains("NaN") Or x.Contains("Infinity"))
        ' The weather file's header is skipped; its first column starts with the year and column 4
        ' holds the day's rain, summed per year with Val, which reads a dot decimal in every
        ' culture.
        Dim weather = File.ReadAllLines(Path.Combine(olive.Run.Folder, "weather", "example_station.csv")).Skip(1).Select(Function(l) l.Split(","c))
        Dim rain = SampleRun.Column(olive.Table("output_water_annual"), "sum_rain")
        For y = 0 To 2
            Dim year = (2016 + y).ToString()
            Dim expected = weather.Where(Function(w) w(0).StartsWith(year)).Sum(Function(w) Val(w(4)))
            ' The simulated yearly rain may differ from the file's sum by at most 0.5.
            Assert.InRange(rain(y), expected - 0.5, expected + 0.5)
        Next
    End Sub

    <Fact>
    Public Sub Olive_sets_fruit_and_is_harvested_from_the_second_year()
        Dim annual = olive.Table("output_growth_annual")
        For Each name In {"yield_fresh", "yield_dry", "nfru"}
            Dim values = SampleRun.Column(annual, name)
            ' The first year must have no harvest at all, and each later year a positive one.
            Assert.Equal(0.0, values(0))
            Assert.All(values.Skip(1), Sub(v) Assert.True(v > 0, name))
        Next
        Assert.All(SampleRun.Column(annual, "lai"), Sub(v) Assert.True(v > 0.5))
    End Sub

    <Fact>
    Public Sub Crown_keeps_its_cover_on_day_one_and_grows()
        Dim daily = olive.Table("output_growth_daily")
        Dim gc = SampleRun.Column(daily, "gc")
        Dim volume = SampleRun.Column(daily, "tree_volume")
        ' Starting crown cover lies between 0.34 and 0.37; after that no day may change the volume
        ' by 5 % or more, so 10.0 may move only to between 9.5 and 10.5 exclusive.
        Assert.InRange(gc(0), 0.34, 0.37)
        Assert.True(volume.Last() > volume.First())
        For i = 1 To volume.Length - 1
            Assert.True(Math.Abs(volume(i) - volume(i - 1)) < 0.05 * volume(i - 1), "jump on row " & i)
        Next
    End Sub

    <Fact>
    Public Sub Phenology_is_finite_and_leaves_stage_7_after_harvest()
        Dim phen = olive.Table("output_phenology_daily")
        Assert.DoesNotContain(phen.SelectMany(Function(r) r), Function(x) x.Contains("NaN") Or x.Contains("Infinity"))
        Dim stage = SampleRun.Column(phen, "fruit_stage")
        ' Exactly three days sit at fruit stage 7; after each of the first two, stage 2 must come
        ' again, and since Skip(i) keeps day i onward this shows the stage leaves 7.
        Dim harvest_rows = Enumerable.Range(0, stage.Length).Where(Function(i) stage(i) = 7).ToList()
        Assert.Equal(3, harvest_rows.Count)
        Assert.All(harvest_rows.Take(2), Sub(i) Assert.Contains(2.0, stage.Skip(i)))
    End Sub

    <Fact>
    Public Sub Reserve_gets_half_the_supply_without_leaves_and_pays_the_respiration_photosynthesis_cannot()
        Dim daily = olive.Table("output_growth_daily")
        Dim veg = SampleRun.Column(olive.Table("output_phenology_daily"), "veg_stage")
        Dim gross = SampleRun.Column(daily, "gross_phot")
        Dim resp = SampleRun.Column(daily, "resp_m")
        Dim reserve = SampleRun.Column(daily, "c_reserve_gluc")
        ' Without leaf growth half the supply left after respiration goes to the reserve and half to the roots,
        ' which hand their fine-root quarter back when they cannot grow; a reserve below its critical level
        ' first takes a fifth. At most 0.2 + 0.8 * 0.75 of the supply.
        Dim leafless = Enumerable.Range(1, veg.Length - 1).Where(Function(i) veg(i) = 0 And gross(i) > resp(i)).ToList()
        Assert.NotEmpty(leafless)
        Assert.All(leafless, Sub(i) Assert.True(reserve(i) - reserve(i - 1) <= 0.8 * (gross(i) - resp(i)) + 0.01, daily(i + 1)(0)))
        ' On dry summer days maintenance respiration exceeds photosynthesis and the reserve pays the rest.
        Dim short_days = Enumerable.Range(1, veg.Length - 1).Where(Function(i) resp(i) > gross(i)).ToList()
        Assert.NotEmpty(short_days)
        Assert.All(short_days, Sub(i) Assert.True(reserve(i) < reserve(i - 1), daily(i + 1)(0)))
    End Sub

    <Fact>
    Public Sub Pollen_hours_are_the_sunlit_hours_halved_by_15_mm_of_rain_against_10_whatever_the_step()
        ' Both runs rewrite column 4, the rain column, of the weather file with 10.0 and 15.0; the
        ' wet run also doubles n_period_day from 24 to 48, so the halving must hold across step
        ' length.
        Dim dry As New SampleRun("", SampleRun.Weather("example_station.csv", 4, "10.0"))
        Dim wet As New SampleRun("", Sub(folder)
                                         SampleRun.Weather("example_station.csv", 4, "15.0")(folder)
                                         SampleRun.Edit("n_period_day,24", "n_period_day,48", "out", "olive", "olive_rainfed", "input_options_simulation.txt")(folder)
                                     End Sub)
        dry.Assert_finished_without_NaN("olive", "olive_rainfed")
        wet.Assert_finished_without_NaN("olive", "olive_rainfed")
        Dim hours = Function(run As SampleRun) SampleRun.Column(run.Table("olive", "olive_rainfed", "output_growth_annual_olive_sample"), "n_hours_pollen")
        Dim hours_dry = hours(dry), hours_wet = hours(wet)
        For y = 0 To 2
            ' Each year's wet-to-dry ratio of pollen hours must lie between 0.45 and 0.55, as 120
            ' against 240 would.
            Assert.InRange(hours_wet(y) / hours_dry(y), 0.45, 0.55)
        Next
    End Sub

    <Fact>
    Public Sub Two_year_old_tree_loses_its_older_coarse_root_class_in_the_third_year()
        ' The initial tree file's age 15 becomes 2.
        Dim run As New SampleRun("", SampleRun.Edit("age,15", "age,2", "out", "olive", "olive_rainfed", "input_tree_initial.txt"))
        run.Assert_finished_without_NaN("olive", "olive_rainfed")
        Dim daily = run.Table("olive", "olive_rainfed", "output_growth_daily_olive_sample")
        Dim total = SampleRun.Column(daily, "wcroots")
        Dim active = SampleRun.Column(daily, "wcroots_active")
        ' Each of the two yearly classes holds half the initial coarse roots; the older one dies back in 2018.
        Dim end_2017 = daily.FindIndex(Function(r) r(0) = "12/31/2017") - 1
        ' Dead coarse roots are total minus active; their gain from the end of 2017 to the last
        ' day must be 45 to 55 % of day one's total, so 9 to 11 for a total of 20.
        Dim dead_2018 = (total.Last() - active.Last()) - (total(end_2017) - active(end_2017))
        Assert.InRange(dead_2018, 0.45 * total(0), 0.55 * total(0))
    End Sub

    <Fact>
    Public Sub Dry_top_layer_evaporates_no_water_below_a_third_of_its_lower_limit()
        ' The initial soil file's ",0.26," becomes ",0.04,".
        Dim run As New SampleRun("", SampleRun.Edit(",0.26,", ",0.04,", "out", "olive", "olive_rainfed", "input_soil_init.txt"))
        run.Assert_finished_without_NaN("olive", "olive_rainfed")
        ' The header's names hold commas; the top layer of zones 1, 2 and 3 is in columns 1, 11 and 21.
        Dim sw = run.Table("olive", "olive_rainfed", "output_soil_water_content_olive_sample").Skip(1)
        For Each column In {1, 11, 21}
            ' Skip(1) drops the header and raw row columns are read with Val; the minimum may dip
            ' below 0.04 only by 0.000001, room for rounding in the written values.
            Assert.True(sw.Min(Function(r) Val(r(column))) > 0.04 - 0.000001, "column " & column)
        Next
    End Sub

    <Fact>
    Public Sub Canopy_past_LAI_10_is_logged_in_the_run_s_log_and_the_run_goes_on()
        ' Raising lad from 1.2 to 10 drives LAI past 10; all 1096 daily rows must still be written
        ' and every log line must end with the LAI message.
        Dim run As New SampleRun("", SampleRun.Edit("lad,1.2", "lad,10", "out", "olive", "olive_rainfed", "input_tree_initial.txt"))
        run.Assert_finished_without_NaN("olive", "olive_rainfed")
        Assert.Equal(366 + 365 + 365, run.Table("olive", "olive_rainfed", "output_growth_daily_olive_sample").Count - 1)
        Dim log = File.ReadAllLines(Path.Combine(run.Folder, "out", "olive", "olive_rainfed", "olive_sample.log"))
        Assert.NotEmpty(log)
        Assert.All(log, Sub(l) Assert.EndsWith(",""simulation failed due to LAI > 10""", l))
    End Sub
End Class

''' <summary>Hedgerow orchards, sub-daily weather and irrigation, each against the rainfed olive sample.</summary>
<Collection("olive")>
Public Class OliveVariantTests
    Private ReadOnly olive As OliveRun

    Public Sub New(fixture As OliveRun)
        olive = fixture
    End Sub

    ''' <summary>
    ''' Runs input_options_&lt;work_dir&gt;.txt, after the optional edit, and fails at once if that
    ''' work folder's run stopped or wrote NaN.
    ''' </summary>
    Private Shared Function Variant_run(work_dir As String, Optional edit As Action(Of String) = Nothing) As SampleRun
        Dim run As New SampleRun("input_options_" & work_dir & ".txt", edit)
        run.Assert_finished_without_NaN("olive", work_dir)
        Return run
    End Function

    <Fact>
    Public Sub Hedgerow_crown_and_interception_differ_from_the_spheroid()
        Dim hedge = Variant_run("olive_hedgerow")
        Dim daily = hedge.Table("olive", "olive_hedgerow", "output_growth_daily_olive_hedgerow")
        Dim spheroid = olive.Table("output_growth_daily")
        ' Day-one hedgerow cover is 0.49 to 0.52 and volume 7.4 to 7.6; the average qd must differ
        ' from the spheroid sample's by more than 0.02, and every year after the first must still
        ' yield.
        Assert.InRange(SampleRun.Column(daily, "gc")(0), 0.49, 0.52)
        Assert.InRange(SampleRun.Column(daily, "tree_volume")(0), 7.4, 7.6)
        Dim qd_hedge = SampleRun.Column(daily, "qd").Average()
        Dim qd_spheroid = SampleRun.Column(spheroid, "qd").Average()
        Assert.True(Math.Abs(qd_hedge - qd_spheroid) > 0.02, qd_hedge & " " & qd_spheroid)
        Assert.All(SampleRun.Column(hedge.Table("olive", "olive_hedgerow", "output_growth_annual_olive_hedgerow"), "yield_dry").Skip(1), Sub(v) Assert.True(v > 0))
    End Sub

    <Fact>
    Public Sub Wrong_orchard_type_shows_a_message_and_ends()
        Dim run As New SampleRun("", SampleRun.Edit("spheroid", "cylinder", "out", "olive", "olive_rainfed", "input_orchard.txt"),
                                 Sub()
                                     ' Within a 60-second limit, xdotool waits for a window titled
                                     ' exactly fruitcan and sends it Return; its exit code must be
                                     ' 0.
                                     Dim xdotool = Diagnostics.Process.Start("timeout", "60 xdotool search --sync --name ^fruitcan$ key --window %1 Return")
                                     xdotool.WaitForExit()
                                     Assert.Equal(0, xdotool.ExitCode)
                                 End Sub)
        ' After the message the run ends with code 0 and the daily water table holds only its
        ' header row.
        Assert.Equal(0, run.ExitCode)
        Assert.Single(run.Table("olive", "olive_rainfed", "output_water_daily_olive_sample"))
    End Sub

    <Fact>
    Public Sub Sub_daily_weather_gives_the_daily_run_s_ET0_and_photosynthesis()
        Dim hourly = Variant_run("olive_subdaily")
        ' The second run points the options file at the daily station instead of the hourly one;
        ' both cover 14 days, and each day's ET0 must lie within 1 %.
        Dim daily = Variant_run("olive_subdaily", SampleRun.Edit("example_station_hourly.csv", "example_station.csv", "input_options_olive_subdaily.txt"))
        Dim table = Function(run As SampleRun, name As String) run.Table("olive", "olive_subdaily", name & "_olive_subdaily")
        Dim et0_h = SampleRun.Column(table(hourly, "output_water_daily"), "etopm")
        Dim et0_d = SampleRun.Column(table(daily, "output_water_daily"), "etopm")
        Assert.Equal(14, et0_h.Length)
        For i = 0 To 13
            Assert.InRange(et0_h(i), 0.99 * et0_d(i), 1.01 * et0_d(i))
        Next
        Dim phot_h = SampleRun.Column(table(hourly, "output_growth_daily"), "gross_phot").Sum()
        Dim phot_d = SampleRun.Column(table(daily, "output_growth_daily"), "gross_phot").Sum()
        ' Summed gross photosynthesis must agree within 10 %, and be above 50 so that two
        ' near-zero sums cannot pass.
        Assert.InRange(phot_h, 0.9 * phot_d, 1.1 * phot_d)
        Assert.True(phot_h > 50)
    End Sub

    <Theory>
    <InlineData("olive_irrig_plan")>
    <InlineData("olive_irrig_program")>
    Public Sub Irrigation_waters_the_orchard_and_raises_transpiration(work_dir As String)
        ' Each work folder must irrigate more than 100 a year, water on some day, and raise
        ' three-year tree transpiration above the rainfed sample's by more than 100.
        Dim run = Variant_run(work_dir)
        Dim water = run.Table("olive", work_dir, "output_water_annual_" & work_dir)
        Assert.All(SampleRun.Column(water, "sum_irrigation"), Sub(v) Assert.True(v > 100))
        Dim daily = run.Table("olive", work_dir, "output_water_daily_" & work_dir)
        Dim riego = SampleRun.Column(daily, "riego")
        Assert.Contains(riego, Function(v) v > 0)
        Dim rainfed = SampleRun.Column(olive.Table("output_water_annual"), "sum_ep_tree").Sum()
        Assert.True(SampleRun.Column(water, "sum_ep_tree").Sum() > rainfed + 100)
        If work_dir = "olive_irrig_plan" Then
            ' i_start_irrig 121: the refill of the wetted zone is the season's first watering.
            For Each first_day In {"04/30/2016", "05/01/2017", "05/01/2018"}
                ' Day 121 is 30 April in leap year 2016 (31 + 29 + 31 + 30 = 121) and 1 May in
                ' 2017 and 2018; each first watering must exceed 5.
                Assert.True(riego(daily.FindIndex(Function(r) r(0) = first_day) - 1) > 5, first_day)
            Next
            ' Under a culture with comma decimals the plan's 0.7 and 0.25 keep their value.
            Dim comma As New SampleRun("input_options_olive_irrig_plan.txt", culture:="es_ES.UTF-8")
            Assert.Equal(riego, SampleRun.Column(comma.Table("olive", work_dir, "output_water_daily_" & work_dir), "riego"))
        End If
    End Sub
End Class
