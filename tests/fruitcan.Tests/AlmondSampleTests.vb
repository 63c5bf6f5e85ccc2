''' <summary>The almond sample: the path of every species but olive, started with its own options file.</summary>
Public Class AlmondSampleTests

    ''' <summary>
    ''' Fails first if the run stopped early or wrote NaN, so each caller only reads the yearly
    ''' growth table of a finished run.
    ''' </summary>
    Private Shared Function Annual(run As SampleRun) As List(Of String())
        run.Assert_finished_without_NaN("almond", "almond_rainfed")
        Return run.Table("almond", "almond_rainfed", "output_growth_annual_almond_sample")
    End Function

    ''' <summary>
    ''' Only 2016 and 2017 must have nut yield, fruit count and LAI above zero, since Skip(1) drops
    ''' the first year, while branch mass must pass 100 in every year.
    ''' </summary>
    Private Shared Sub Sets_nuts_from_the_second_year(annual As List(Of String()))
        Assert.Equal({2015.0, 2016.0, 2017.0}, SampleRun.Column(annual, "year"))
        For Each name In {"yield_dry", "nfru", "lai"}
            Assert.All(SampleRun.Column(annual, name).Skip(1), Sub(v) Assert.True(v > 0, name))
        Next
        Assert.All(SampleRun.Column(annual, "wbranch"), Sub(v) Assert.True(v > 100))
    End Sub

    <Fact>
    Public Sub Almond_leafs_out_in_spring_sheds_in_autumn_and_sets_nuts()
        Dim run As New SampleRun("input_options_almond.txt")
        Sets_nuts_from_the_second_year(Annual(run))
        Dim phen = run.Table("almond", "almond_rainfed", "output_phenology_daily_almond_sample")
        Dim growth = run.Table("almond", "almond_rainfed", "output_growth_daily_almond_sample")
        Dim veg = SampleRun.Column(phen, "veg_stage")
        Dim wleaf = SampleRun.Column(growth, "wleaf")
        ' Index i of a Column matches table row i + 1, after the header row; the month is the part
        ' of the date before the first slash.
        Dim month = Function(i As Integer) CInt(phen(i + 1)(0).Split("/"c)(0))
        ' Starting at 1 lets i - 1 exist; three changes from stage 0 to 1 and three back to 0 in a
        ' three-year run give one leaf-out and one leaf fall a year.
        Dim leaf_out = Enumerable.Range(1, veg.Length - 1).Where(Function(i) veg(i) = 1 And veg(i - 1) = 0).ToList()
        Dim leaf_fall = Enumerable.Range(1, veg.Length - 1).Where(Function(i) veg(i) = 0 And veg(i - 1) > 0).ToList()
        Assert.Equal(3, leaf_out.Count)
        Assert.All(leaf_out, Sub(i) Assert.InRange(month(i), 3, 5))
        Assert.Equal(3, leaf_fall.Count)
        Assert.All(leaf_fall, Sub(i) Assert.InRange(month(i), 10, 12))
        Assert.All(leaf_fall, Sub(i) Assert.True(wleaf(i) = 0 And wleaf(i - 1) > 0))
    End Sub

    <Fact>
    Public Sub Almond_without_dynamic_growth_restarts_each_year_with_wood()
        Dim run As New SampleRun("input_options_almond.txt", SampleRun.Edit("i_option_dynamic,1", "i_option_dynamic,0", "out", "almond", "almond_rainfed", "input_options_simulation.txt"))
        Sets_nuts_from_the_second_year(Annual(run))
    End Sub
End Class
