''' <summary>Pruning, thinning, harvest and tillage (olive_managed) and the grass cover model (olive_grass).</summary>
Public Class ManagementTests

    ''' <summary>
    ''' Checks the managed run for NaN before its yearly growth table is read.
    ''' </summary>
    Private Shared Function Annual(run As SampleRun) As List(Of String())
        run.Assert_finished_without_NaN("olive", "olive_managed")
        Return run.Table("olive", "olive_managed", "output_growth_annual_olive_managed")
    End Function

    <Fact>
    Public Sub Pruning_cuts_wood_and_leaf_growth_and_thinning_keeps_its_share_of_fruit()
        Dim managed = Annual(New SampleRun("input_options_olive_managed.txt"))
        ' Any pruning wood above 10 becomes 1, so the first year must have exactly 0 and each
        ' later year more than 10; a value of 5, say, stays 5 and fails.
        Assert.Equal({0.0, 1.0, 1.0}, SampleRun.Column(managed, "pruning_wood").Select(Function(w) If(w > 10, 1.0, w)))
        Assert.All(SampleRun.Column(managed, "yield_fresh").Skip(1), Sub(v) Assert.True(v > 0))

        ' A 25 % cut in February 2017 takes a quarter of last season's leaf growth, and so of 2017's fruit.
        Dim unpruned = Annual(New SampleRun("input_options_olive_managed.txt", SampleRun.Edit("2017-02-15,25", "2017-02-15,0", "out", "olive", "olive_managed", "input_pruning.txt")))
        ' Index 1 is the second year, the season the February 2017 cut acts on; 300 fruit against
        ' 400 unpruned gives 0.75.
        Assert.InRange(SampleRun.Column(managed, "nfru")(1) / SampleRun.Column(unpruned, "nfru")(1), 0.74, 0.76)

        ' An empty thinning file leaves the crop unthinned; the managed run must keep 59 to 61 %
        ' of that second-year fruit count.
        Dim unthinned = Annual(New SampleRun("input_options_olive_managed.txt", Sub(folder) File.WriteAllText(Path.Combine(folder, "out", "olive", "olive_managed", "input_thinning.txt"), "")))
        Dim kept = SampleRun.Column(managed, "nfru")(1) / SampleRun.Column(unthinned, "nfru")(1)
        Assert.InRange(kept, 0.59, 0.61)
    End Sub

    <Fact>
    Public Sub Grass_grows_after_sowing_is_cut_at_mowing_and_dies_after_herbicide()
        Dim run As New SampleRun("input_options_olive_grass.txt")
        run.Assert_finished_without_NaN("olive", "olive_grass")
        Dim grass = run.Table("olive", "olive_grass", "output_grass_daily_olive_grass")
        ' FindIndex counts the header row, so -1 turns a table row into an index of Column's
        ' values; a date not in the table gives -2.
        Dim day = Function(d As String) grass.FindIndex(Function(r) r(0) = d) - 1
        Dim lai = SampleRun.Column(grass, "lai_grass")
        Dim green = SampleRun.Column(grass, "lai_grass_green")
        Dim ep = SampleRun.Column(grass, "ep_grass_over_orchard")
        Dim biomass = SampleRun.Column(grass, "biomass_grass")
        Dim sowing = day("10/15/2016"), mowing = day("04/10/2017"), herbicide = day("05/02/2017"), sowing_again = day("10/15/2017")
        Assert.Equal(0.0, lai(sowing))
        Assert.True(lai(sowing + 30) > 0.3 And ep(sowing + 30) > 0)
        Assert.True(biomass(mowing - 1) > 50)
        Assert.Equal(0.0, biomass(mowing))
        Assert.True(green(herbicide - 1) > 0.5)
        ' Skip and Take cover the herbicide day up to the day before the second sowing, and green
        ' LAI must stay exactly 0 on each of those days.
        Assert.All(green.Skip(herbicide).Take(sowing_again - herbicide), Sub(g) Assert.Equal(0.0, g))
        Assert.True(green(sowing_again + 60) > 0.5, "the second sowing grows")

        ' Mown grass enters the soil pools once, so heterotrophic respiration does not keep climbing after it.
        Dim resp_h = SampleRun.Column(run.Table("olive", "olive_grass", "output_co2_flux_olive_grass"), "co2_resp_h")
        ' If heterotrophic respiration is 1.0 the day after mowing, ten days later it must be
        ' under 2.0.
        Assert.True(resp_h(mowing + 10) < 2 * resp_h(mowing + 1))
        ' The herbicide's dead grass and roots reach the pools as those of a mowing on the same day would.
        Dim mown As New SampleRun("input_options_olive_grass.txt", SampleRun.Edit("2017-05-02,herbicide", "2017-05-02,mowing", "out", "olive", "olive_grass", "input_grass_dates.txt"))
        ' Reads c_resistant at index 1, the second year, of each run's carbon storage table; the
        ' two runs must agree within 1.
        Dim resistant = Function(r As SampleRun) SampleRun.Column(r.Table("olive", "olive_grass", "output_carbon_storage_olive_grass"), "c_resistant")(1)
        Assert.InRange(resistant(run), resistant(mown) - 1, resistant(mown) + 1)
    End Sub
End Class
