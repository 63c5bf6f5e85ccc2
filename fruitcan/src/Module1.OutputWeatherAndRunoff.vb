' Appends the simulation's annual and daily results as CSV rows, one file per flag set in
' i_code_output. It also holds the weather and grass input readers and the daily process routines:
' FAO Penman-Monteith reference evapotranspiration, maintenance respiration, rainfall interception
' and SCS curve-number runoff. These routines share module-level state. rainfall_part sets
' precip_soil and adds to cum_ecr, and cncalc turns cum_ecr, soil group, tree cover and grass
' settings into cn1, cn2 and cn3. runoff reads all of these, so it must come after both for a
' given day. es, delta and deltaprima are a vapour pressure polynomial and its first and second
' temperature derivatives.
Imports System.IO
Partial Module Module1

    ''' <summary>
    ''' Each call adds one row, keyed by xdate.Year, to every enabled annual file. Files open in
    ''' append mode, so rows from earlier calls and earlier runs with the same run_name stay, and no
    ''' header is written here. Str always uses a period decimal and puts a leading space before
    ''' non-negative numbers.
    ''' </summary>
    Public Sub write_annual_output()

        If i_code_output(4) <> 0 Then
            Using writer As StreamWriter = New StreamWriter(work_dir_complete & "\output_growth_annual_" & run_name & ".csv", True)
                ' fstage(iyearsim, 3) is joined without Str, so it takes its default string form.
                ' The mixed + and & both concatenate here because every operand is already a
                ' string.
                writer.WriteLine(Str(xdate.Year) & "," & fstage(iyearsim, 3) & "," + Str(yield_fresh) & "," + Str([yield]) & "," + Str(lai_max) & "," + Str(n_fruit_h) & "," + Str(h_plants) _
                                    & "," + Str(tree_volume) & "," + Str(gc_tree) & "," + Str(wleaf) & "," + Str(wstem) & "," + Str(wbranch) & "," + Str(wcroots) & "," + Str(wfrootst) _
                                    & "," + Str(biomass) & "," + Str(pruning_wood) & "," + Str(sum_interc_par) & "," + Str(yield_hi) & "," + Str(yield_fresh_hi) & "," + Str(n_hours_pollen) & "," + Str(cp_season) & "," + Str(n_frost) & "," + Str(n_mild_frost) & "," + Str(n_severe_frost) _
                                    & "," + Str(n_frost_bb) & "," + Str(n_mild_frost_bb) & "," + Str(n_severe_frost_bb) & "," + Str(n_heat) & "," + Str(n_mild_heat) & "," + Str(n_severe_heat))
            End Using
        End If

        ' n_fruit_h is cleared after the growth row is built, even when that file is disabled, so
        ' whatever adds to it next starts from zero.
        n_fruit_h = 0
        If i_code_output(10) <> 0 Then
            Using writer As StreamWriter = New StreamWriter(work_dir_complete & "\output_water_annual_" & run_name & ".csv", True)
                ' The last column is the total water input, irrigation plus rain, summed at write
                ' time.
                writer.WriteLine(Str(xdate.Year) & "," & Str(sum_et0) & "," & Str(sum_et) & "," & Str(sum_e_soil) & "," & Str(sum_ep_tree) & "," & Str(sum_ep_tree_max) & "," &
                            Str(sum_rain_interc) & "," & Str(sum_rain) & "," & Str(sum_drainage) & "," & Str(sum_irrigation) & "," & Str(sum_runoff) & "," & Str(sum_ep_grass) & "," & Str(sum_irrigation + sum_rain))
            End Using
        End If

        If i_code_output(8) <> 0 Then
            Using writer As StreamWriter = New StreamWriter(work_dir_complete & "\output_ratios_annual_" & run_name & ".csv", True)
                writer.WriteLine(Str(xdate.Year) & "," & Str(harvest_index) & "," & Str(rue_fruit) & "," & Str(wue_b_ep) & "," & Str(wue_yield_et))
            End Using
        End If

        If i_code_output(1) <> 0 Then
            Using writer As StreamWriter = New StreamWriter(work_dir_complete & "\output_carbon_storage_" & run_name & ".csv", True)
                writer.WriteLine(Str(xdate.Year) & "," & Str(c_pool_labile_total) & "," & Str(c_pool_resistant_total) & "," & Str(c_pool_stable_total) & "," & Str(c_tree_biomass) _
                                    & "," & Str(sum_nee) & "," & Str(sum_gross_phot) & "," & Str(sum_resp_m) & "," & Str(sum_resp_g) & "," & Str(sum_resp_h))
            End Using
        End If

    End Sub

    ''' <summary>
    ''' Each call adds one row per enabled daily file. xdate is written in its default,
    ''' culture-dependent date form, while every number goes through Str.
    ''' </summary>
    Public Sub write_daily_output()

        If i_code_output(5) <> 0 Then
            Using writer As StreamWriter = New StreamWriter(work_dir_complete & "\output_growth_daily_" & run_name & ".csv", True)
                ' resp_h is scaled by 44/12, and grass photosynthesis by 44/30 and by
                ' frac_area_grass. The CO2 flux file applies the same factors to these two
                ' columns.
                writer.WriteLine(xdate & "," & Str(f_stage) & "," & Str(wleaf) & "," & Str(wstem) & "," & Str(wbranch) & "," & Str(wcroots) & "," & Str(wfrootst) _
                              & "," & Str(wfruit) & "," & Str(c_reserve_gluc) & "," & Str(wbranch_active) & "," & Str(wcroots_active) & "," & Str(lai) & "," & Str(qd) & "," & Str(gc_tree) & "," & Str(tree_volume) _
                              & "," & Str(gross_phot) & "," & Str(gross_phot_fruit) & "," & Str(resp_g) & "," & Str(resp_m) _
                              & "," & Str(resp_h * 44 / 12) + "," & Str(net_phot_grass * 44 / 30 * frac_area_grass))
            End Using
        End If

        If i_code_output(11) <> 0 Then
            Using writer As StreamWriter = New StreamWriter(work_dir_complete & "\output_water_daily_" & run_name & ".csv", True)
                ' total_sw() is evaluated at the moment the row is built. Grass transpiration is
                ' scaled by the grassed fraction, as in the grass file.
                writer.WriteLine(xdate & "," & Str(et0pm) & "," & Str(e_soil) & "," & Str(ep_tree) & "," & Str(ep_tree_max) & "," & Str(et) & "," & Str(riego) & "," &
                             Str(rain) & "," & Str(draintot) & "," & Str(total_sw()) & "," & Str(total_root_length) & "," & Str(runoftot) & "," & Str(ep_grass * frac_area_grass))
            End Using
        End If

        If i_code_output(9) <> 0 Then
            Using writer As StreamWriter = New StreamWriter(work_dir_complete & "\output_soil_water_content_" & run_name & ".csv", True)
                ' Writes 30 values: layers 1 to 10 for the first column of swc, then for the
                ' second, then for the third. The second index is the same one runoff takes as
                ' lll. The ten layers are fixed here whatever n_layer is.
                writer.WriteLine(xdate & "," & Str(swc(1, 1)) & "," & Str(swc(2, 1)) & "," & Str(swc(3, 1)) & "," & Str(swc(4, 1)) & "," & Str(swc(5, 1)) & "," & Str(swc(6, 1)) _
                      & "," & Str(swc(7, 1)) & "," & Str(swc(8, 1)) & "," & Str(swc(9, 1)) & "," & Str(swc(10, 1)) _
                      & "," & Str(swc(1, 2)) & "," & Str(swc(2, 2)) & "," & Str(swc(3, 2)) & "," & Str(swc(4, 2)) & "," & Str(swc(5, 2)) & "," & Str(swc(6, 2)) _
                      & "," & Str(swc(7, 2)) & "," & Str(swc(8, 2)) & "," & Str(swc(9, 2)) & "," & Str(swc(10, 2)) _
                      & "," & Str(swc(1, 3)) & "," & Str(swc(2, 3)) & "," & Str(swc(3, 3)) & "," & Str(swc(4, 3)) & "," & Str(swc(5, 3)) & "," & Str(swc(6, 3)) _
                      & "," & Str(swc(7, 3)) & "," & Str(swc(8, 3)) & "," & Str(swc(9, 3)) & "," & Str(swc(10, 3)))
            End Using
        End If

        If i_code_output(7) <> 0 Then
            Using writer As StreamWriter = New StreamWriter(work_dir_complete & "\output_phenology_daily_" & run_name & ".csv", True)
                writer.WriteLine(xdate & "," & Str(v_stage) & "," & Str(f_stage) & "," & Str(xstage) & "," & Str(cum_cp) & "," & Str(sumdtt_stage5))
            End Using
        End If

        ' The grass file needs both grass simulation turned on and its own output flag.
        If i_option_grass > 0 Then
            If i_code_output(3) <> 0 Then
                Using writer As StreamWriter = New StreamWriter(work_dir_complete & "\output_grass_daily_" & run_name & ".csv", True)
                    writer.WriteLine(xdate & "," & Str(lai_grass) & "," & Str(lai_grass_green) & "," & Str(lai_grass_senesc) & "," & Str(ep_grass * frac_area_grass) & "," &
                               Str(sum_tt_grass) & "," & Str(root_depth_grass) & "," & Str(swf1) & "," & Str(swf2) & "," & Str(biomass_grass) & "," & Str(net_phot_grass))
                End Using
            End If
        End If

        If i_code_output(2) <> 0 Then
            ' Gross photosynthesis and both respiration terms are scaled by 44/30 and
            ' heterotrophic respiration by 44/12. The grass term is also weighted by
            ' frac_area_grass.
            Using writer As StreamWriter = New StreamWriter(work_dir_complete & "\output_co2_flux_" & run_name & ".csv", True)
                writer.WriteLine(xdate & "," & Str(co2_flux_chamber) & "," & Str(co2_flux_soil) & "," & Str(co2_flux_eddy) & "," & Str(gross_phot * 44 / 30) & "," &
                             Str(resp_m * 44 / 30) & "," & Str(resp_g * 44 / 30) & "," & Str(resp_h * 44 / 12) & "," & Str(net_phot_grass * 44 / 30 * frac_area_grass) & "," & Str(c_pool_labile_total))
            End Using
        End If

    End Sub

    ''' <summary>
    ''' Reads the weather CSV into meteo_dict, a dictionary from each row's timestamp to a hashtable
    ''' of solrad, tmax, tmin, rain, wind and vp. It then derives data_per_day from the row count
    ''' and the span of dates. The first line is read and discarded as a header.
    ''' </summary>
    Public Sub read_weather_dt()

        Dim n, daysim, dpd As Integer
        Dim d1 As Date
        ' Rows are stored from index 1 because n is incremented before each store. Index 0 stays
        ' unused, and at most 90000 rows fit.
        Dim adate(90000) As DateTime
        Dim linea As String
        Dim dailyWeather As Dictionary(Of DateTime, Hashtable)
        Dim hashReader() As Hashtable

        dailyWeather = New Dictionary(Of DateTime, Hashtable)
        ReDim hashReader(90000)

        ' The path is relative to the process's current directory, not to work_dir_complete.
        Using AppReader As StreamReader = New StreamReader("weather\" & weather_file)
            linea = AppReader.ReadLine
            linea = AppReader.ReadLine
            Do While Not linea Is Nothing
                Dim values() As String = linea.Split(","c)
                n = n + 1
                ' CDate parses the first field with the current culture, so the date format must
                ' match the machine's settings.
                d1 = CDate(values(0))
                adate(n) = d1
                ' The hashtables store the fields as the numbers Val reads, whatever the culture.
                hashReader(n) = New Hashtable()
                hashReader(n).Add("solrad", Val(values(1)))
                hashReader(n).Add("tmax", Val(values(2)))
                hashReader(n).Add("tmin", Val(values(3)))
                hashReader(n).Add("rain", Val(values(4)))
                hashReader(n).Add("wind", Val(values(5)))
                hashReader(n).Add("vp", Val(values(6)))
                ' Dictionary.Add throws on a repeated timestamp, so each date-time may appear only
                ' once in the file.
                dailyWeather.Add(d1, hashReader(n))
                linea = AppReader.ReadLine
            Loop
        End Using
        meteo_dict = dailyWeather

        ' TotalDays is rounded into an Integer. For example, hourly rows from 00:00 on the first
        ' day to 23:00 on day 365 span 364.96 days, which rounds to 365, and 8760 / 365 gives 24
        ' rows per day.
        daysim = (adate(n) - adate(1)).TotalDays
        ' Daily data over 365 rows spans 364 days, and 365 / 364 rounds to 1. A file with a single
        ' row gives a zero span, and converting the infinite quotient to Integer fails.
        dpd = n / daysim
        data_per_day = dpd

    End Sub

    ''' <summary>
    ''' Only ever lowers the fruit count. The fruit mass is cut in the same proportion, so the mean
    ''' mass per fruit is unchanged.
    ''' </summary>
    Public Sub thinning()
        If n_fruit > n_fruit_after_thinning Then
            ' For example, 200 fruits weighing 40 thinned to 150 leave 150 / 200 × 40 = 30.
            wfruit = n_fruit_after_thinning / n_fruit * wfruit
            n_fruit = n_fruit_after_thinning
        End If
    End Sub

    ''' <summary>
    ''' Reads name,value lines from input_grass.txt in work_dir_complete into grass_data. It then
    ''' copies the named parameters into module variables and builds the code_grass day-of-year
    ''' mask. Every line must hold a comma, since keyval(1) is read unconditionally.
    ''' </summary>
    Public Sub read_input_grass()

        Dim Lines() = IO.File.ReadAllLines(work_dir_complete & "\input_grass.txt")
        Dim str_var As String
        Dim str_val As String

        For i = 0 To Lines.Length - 1
            Dim keyvalJoined As String = Lines(i)
            Dim keyval() As String = keyvalJoined.Split(","c)
            str_var = Trim(keyval(0))
            str_val = Trim(keyval(1))
            ' grass_data must already exist, and Val reads the text value with a dot decimal
            ' whatever the culture.
            grass_data.Add(str_var, Val(str_val))
        Next i

        ' Each parameter is looked up by its exact name, so the file's first fields must match
        ' these keys.
        a1_grass = grass_data("a1_grass")
        a2_grass = grass_data("a2_grass")
        a3_grass = grass_data("a3_grass")
        frac_area_grass = grass_data("frac_area_grass")
        tbase_grass = grass_data("tbase_grass")
        zgrfac = grass_data("zgrfac")
        factor_grass = grass_data("factor_grass")
        root_depth_grass_max = grass_data("root_depth_grass_max")
        tt_grass_effective_emergence = grass_data("tt_grass_effective_emergence")
        tt_grass_growth_end = grass_data("tt_grass_growth_end")
        tt_grass_senes_start = grass_data("tt_grass_senes_start")
        tt_grass_senes_end = grass_data("tt_grass_senes_end")
        initial_grass_biomass = grass_data("initial_grass_biomass")
        tt_herbicide_kill = grass_data("tt_herbicide_kill")
        date_start_grass = grass_data("date_start_grass")
        date_end_grass = grass_data("date_end_grass")

        ' Grass cover (1) on the days of year from date_start_grass to date_end_grass, both included and
        ' across the new year when the start is later, and fallow (0) elsewhere.
        For i = 1 To 366
            If date_start_grass <= date_end_grass Then
                code_grass(i) = If(i >= date_start_grass And i <= date_end_grass, 1, 0)
            Else
                ' For example, a start of 300 and an end of 60 mark days 300 to 366 and 1 to 60 as
                ' grass.
                code_grass(i) = If(i >= date_start_grass Or i <= date_end_grass, 1, 0)
            End If
        Next i

    End Sub

    ''' <summary>
    ''' Sets vpd, et0pm and et0pf from the day's tmax, tmin, solrad, rext, emedio, wind_medio and
    ''' altitude. et0pf is a simplified Penman estimate that reuses the same net radiation n.
    ''' </summary>
    Public Sub et0_pm_fao()

        ' ET0 Penman-Monteith calculation (FAO)

        Dim ea As Single
        Dim w As Single
        Dim fc As Single
        Dim nc As Single
        Dim ta As Single
        Dim l As Single
        Dim ps As Single
        Dim y As Single
        Dim eter As Single
        Dim etp As Single
        Dim n As Single

        ea = emedio
        w = wind_medio
        fc = solrad / rext '          ! fraction of sunshine hours
        ' nc maps the sunshine fraction linearly, with 0.25 giving 0 and 0.75 giving 1, and is
        ' clamped to that range. For example, fc = 0.5 gives 0.5, which becomes 0.55 after the
        ' later 0.9·nc + 0.1 step.
        nc = (fc - 0.25) / 0.5

        nc = max(nc, 0.0)
        nc = min(nc, 1.0)
        ta = 0.5 * (tmax + tmin)

        ' The module-level vpd is overwritten here. It is the mean of es at tmax and tmin minus
        ' the actual vapour pressure.
        vpd = 0.5 * (es(tmax) + es(tmin)) - ea

        ' Miscellaneous variables
        l = 2.5 - 0.002361 * ta
        ' Pressure in kPa falls linearly with altitude and feeds the psychrometric term y, which
        ' also rises slightly with mean temperature.
        ps = 101.3 - 0.0115 * altitude
        y = 0.000646 * (1 + 0.000946 * ta) * ps

        ' Longwave term built from the fourth powers of tmax and tmin in kelvin (273 added). Below
        ' it is scaled by the emissivity factor n and the cloud factor nc.
        eter = 0.000000000995 * ((273 + tmax) ^ 4 + (273 + tmin) ^ 4)

        ' n first holds the vapour-pressure emissivity factor. It is reused as net radiation two
        ' lines later, so these steps must stay in this order.
        n = 0.34 - 0.14 * ea ^ 0.5
        nc = 0.9 * nc + 0.1
        etp = eter * n * nc
        ' Net radiation is built as 0.77 × solrad / l minus the longwave loss, then multiplied
        ' back by l. The et0pm formula below divides by l again to give mm per day.
        n = (0.77 * solrad / l - etp) * l
        'ETo_PM_FAO (mm dia-1)
        et0pm = (delta(ta) * n + 0.5 * vpd * w) / (delta(ta) + y * (1 + 0.332 * w)) / l

        ' Evaporative demand according to FAO:
        '	Er = GAMMA * (Cnum/(Tmed+273)) * U2 * Dpres
        '		Er: Radiation drying power (mm day-1)
        '		GAMMA: Psycrometric constant (kPa oC-1)
        '		Cnum: (900, 273+Tmax) or (1600, Tmed+273); (K mm s3 Mg-1 day-1)
        '		Cden: (0.34, 0.38); (s m-1)
        '		VIRTUAL_TEMP: 273+Tmed; (K)
        '		Vpres: Vapor pressure; (kPa)
        '		Dpres: Vapor pressure deficit; (kPa)
        '		U2: Wind speed at 2 m; (m s-1)
        '		G: Soil Heat Flux = 0
        '		Rn: Net radiation; (MJ m-2 day-1)

        'Alternative coefficients:
        'Simplified version of Penman's equation
        'It uses actual vapor pressure, and includes a wind function
        Dim eeq, fu As Single
        ' eeq is the radiation weight delta / (delta + y), and 1 − eeq weights the aerodynamic
        ' part.
        eeq = delta(ta) / (delta(ta) + y)
        ' Multiplying w by 86.4 turns m s-1 into km per day before the wind function is applied.
        fu = 2.7 * (1.0 + w * 86.4 / 100.0)
        et0pf = eeq * n / 2.45 + (1.0 - eeq) * vpd * fu

        ' VPD = es - ea
        ' VPD: Vapor pressure deficit (kPa)

    End Sub

    ''' <summary>
    ''' Splits the day into n_period_day periods. In each one, every organ's maintenance respiration
    ''' is mass × reference rate × exp(beta × T) × 1/n_period_day. Leaves, stems, branches and fruit
    ''' use the period's tair_h, while fine and coarse roots use the daily mean. Coarse roots reuse
    ''' the branch coefficients.
    ''' </summary>
    Public Sub respiration_m()

        Dim f_bm, rm_h, rm_l, rm_s, rm_cr, rm_fr As Single
        Dim tcanopy, tavg, rm_fruit_max As Single

        resp_m = 0
        resp_m_above = 0
        resp_m_below = 0
        ' With n_period_day = 24 and a constant temperature, the 24 terms add up to exactly one
        ' day's rate.
        f_bm = 1.0 / n_period_day
        tavg = 0.5 * (tmax + tmin)
        For j = 1 To n_period_day
            tcanopy = tair_h(j)
            rm_l = wleaf * r_ref_leaf * Math.Exp(beta_leaf * tcanopy) * f_bm
            rm_fr = wfrootst * r_ref_fine_root * Math.Exp(beta_fine_root * tavg) * f_bm
            rm_s = wstem * r_ref_stem * Math.Exp(beta_stem * tcanopy) * f_bm
            rm_cr = wcroots_active * r_ref_branch * Math.Exp(beta_branch * tavg) * f_bm
            rm_h = wbranch_active * r_ref_branch * Math.Exp(beta_branch * tcanopy) * f_bm
            rm_fruit_max = wfruit * r_ref_fruit * Math.Exp(beta_fruit * tcanopy) * f_bm
            resp_m_above = rm_l + rm_fruit_max + rm_s + rm_h + resp_m_above
            resp_m_below = rm_fr + rm_cr + resp_m_below
            resp_m = rm_l + rm_fruit_max + rm_s + rm_h + rm_fr + rm_cr + resp_m
            ' resp_m and its above- and below-ground parts are reset at entry, but the per-organ
            ' totals rm_leaf to rm_fruit are not reset here, so they keep adding across calls.
            rm_leaf = rm_leaf + rm_l
            rm_shoot = rm_shoot + rm_s
            rm_branch = rm_branch + rm_h
            rm_croot = rm_croot + rm_cr
            rm_froot = rm_froot + rm_fr
            rm_fruit = rm_fruit + rm_fruit_max
        Next j
    End Sub

    ''' <summary>
    ''' Q10 factor. For example, q10 = 2, tref = 20 and t = 30 give 2^1 = 2.
    ''' </summary>
    Public Function f_resp_t(q10_resp As Single, tref As Single, t As Single) As Single
        f_resp_t = q10_resp ^ ((t - tref) / 10.0)
    End Function

    ''' <summary>
    ''' Sums the heat capacity of dry air and of water vapour, each weighted by its density. The
    ''' dry-air density comes from altitude-corrected pressure and temperature, and the vapour
    ''' density from 0.622·e / (patm − e).
    ''' </summary>
    Public Function rhocp(t As Single, e As Single) As Single
        ' CALCULATES THE PRODUCT OF AIR DENSITY TIMES THE SPECIFIC HEAT OF MOIST AIR
        ' (dry air plus water vapour)
        '   t: air temperature (oC)
        '   e: vapour pressure (kPa)

        Dim cp, cpv, patm, rhoa, rhov As Single

        cp = 1.01
        cpv = 1.88
        ' Barometric formula: pressure falls from 101.3 kPa at sea level as altitude rises.
        patm = 101.3 * (1 - altitude / 44308) ^ 5.2568 ' kPa

        rhoa = patm * 29 / 8.310001 / (t + 273) * 1000.0
        rhov = rhoa * 0.622 * e / (patm - e)
        rhocp = cp * rhoa + cpv * rhov

    End Function

    ''' <summary>
    ''' Quartic in °C divided by 1000 to give kPa. For example, ta = 0 gives 0.617 and ta = 20 gives
    ''' 2337.5 / 1000 ≈ 2.34 kPa.
    ''' </summary>
    Public Function es(ta As Single) As Single

        Dim a, b, c, d, e As Single

        a = 617.4
        b = 42.22
        c = 1.675
        d = 0.01408
        e = 5.818 / 10000.0

        es = (a + b * ta + c * ta ^ 2 + d * ta ^ 3 + e * ta ^ 4) / 1000.0      '! kPa (q9 etaft)

    End Function

    ''' <summary>
    ''' Term-by-term derivative of es. At 20 °C it gives (42.22 + 67 + 16.9 + 18.62) / 1000 ≈ 0.145
    ''' kPa per °C, which et0_pm_fao uses as the slope term.
    ''' </summary>
    Public Function delta(ta As Single) As Single

        Dim b, c, d, e As Single
        b = 42.22
        c = 1.675
        d = 0.01408
        e = 5.818 / 10000.0

        delta = (b + 2.0 * c * ta + 3.0 * d * ta ^ 2 + 4.0 * e * ta ^ 3) / 1000.0  ' kPa oC-1

    End Function

    ''' <summary>
    ''' Second derivative of the es polynomial, with the same division by 1000.
    ''' </summary>
    Public Function deltaprima(ta As Single) As Single

        Dim c, d, e As Single

        c = 1.675
        d = 0.01408
        e = 5.818 / 10000.0

        deltaprima = (2.0 * c + 6.0 * d * ta + 12.0 * e * ta ^ 2) / 1000.0  ' ! kPa oC-1 *1000

    End Function

    ''' <summary>
    ''' r1 takes the + square root and r2 the − one. For example, alfar = 1, beta = −3 and gamma = 2
    ''' give r1 = 2 and r2 = 1. A negative discriminant makes Math.Sqrt return NaN for both roots.
    ''' </summary>
    Public Sub root2(alfar As Single, beta As Single, gamma As Single, ByRef r1 As Single, ByRef r2 As Single)

        'solves alfa x2 + beta x + gamma = 0

        r1 = (-beta + Math.Sqrt(beta * beta - 4.0 * alfar * gamma)) / (2.0 * alfar)
        r2 = (-beta - Math.Sqrt(beta * beta - 4.0 * alfar * gamma)) / (2.0 * alfar)

    End Sub

    ''' <summary>
    ''' Sets cn2 for average moisture and derives the dry cn1 and wet cn3 from it. Rows of each
    ''' table are indexed by i_soilh 1 to 4, and columns by icn.
    ''' </summary>
    Public Sub cncalc()

        ' Cn values: (SCS-TR-142, January 1986)
        ' rows: hydrologic soil group; columns: 1 = low tree cover, 2 = tree cover

        Dim h_data(4, 2) As Single
        Dim cncorra(4) As Single
        Dim cncorrb(4) As Single
        Dim cncorrc(4) As Single
        Dim cn_notillage(4, 2) As Single
        Dim cn_rate(4) As Single
        Dim cn_tillage(4, 2) As Single
        Dim cn_settled(4, 2) As Single
        Dim cn_var_amc As Single
        Dim var_a_amc As Single
        Dim cn_till As Single
        Dim icn As Integer

        ' Tree ground cover below 0.15 selects column 1 of every table, and anything higher
        ' selects column 2.
        If (gc_tree < 0.15) Then
            icn = 1
        Else
            icn = 2
        End If

        h_data(1, 1) = (72)
        h_data(1, 2) = (76)
        h_data(2, 1) = (83)
        h_data(2, 2) = (83)
        h_data(3, 1) = (89)
        h_data(3, 2) = (89)
        h_data(4, 1) = (92)
        h_data(4, 2) = (92)

        cncorra(1) = 77
        cncorrb(1) = -0.0208
        cncorrc(1) = 0.0001916
        cncorra(2) = 85
        cncorrb(2) = -0.0072
        cncorrc(2) = 0
        cncorra(3) = 90
        cncorrb(3) = -0.0055
        cncorrc(3) = 0
        cncorra(4) = 94
        cncorrb(4) = -0.0037
        cncorrc(4) = 0

        ' without grass, without tillage
        cn_notillage(1, 1) = 77
        cn_notillage(1, 2) = 74
        cn_notillage(2, 1) = 86
        cn_notillage(2, 2) = 84
        cn_notillage(3, 1) = 90
        cn_notillage(3, 2) = 90
        cn_notillage(4, 1) = 94
        cn_notillage(4, 2) = 94

        ' after tillage: values right after tillage and after settling, with settling rate
        cn_rate(1) = 0.06
        cn_tillage(1, 1) = 61
        cn_tillage(1, 2) = 58
        cn_settled(1, 1) = 71
        cn_settled(1, 2) = 75
        cn_rate(2) = 0.004
        cn_tillage(2, 1) = 72
        cn_tillage(2, 2) = 72
        cn_settled(2, 1) = 81
        cn_settled(2, 2) = 81
        cn_rate(3) = 0.003
        cn_tillage(3, 1) = 76
        cn_tillage(3, 2) = 76
        cn_settled(3, 1) = 88
        cn_settled(3, 2) = 88
        cn_rate(4) = 0.0005
        cn_tillage(4, 1) = 80
        cn_tillage(4, 2) = 80
        cn_settled(4, 1) = 90
        cn_settled(4, 2) = 90

        Dim cncoef As Single
        cncoef = 0.026

        cn_till = cn_tillage(i_soilh, icn)
        var_a_amc = cn_settled(i_soilh, icn)
        ' A tilled curve number relaxes exponentially from its freshly tilled value toward its
        ' settled value as rain energy builds up. For soil 1 with low cover and cum_ecr = 100:
        ' exp(−0.06 × 100 × 0.35) = 0.122, so CN = 71 − 10 × 0.122 ≈ 69.8.
        cn_var_amc = var_a_amc + (cn_till - var_a_amc) * Math.Exp(-cn_rate(i_soilh) * cum_ecr * (1.0 - cncoef / 0.04))

        If (i_option_grass = 0) Then
            If (i_option_tillage = 0) Then
                cn2 = cn_notillage(i_soilh, icn)
            Else
                cn2 = cn_var_amc
            End If
        Else

            ' grass

            Dim cn_grass, cn_grass_poor_cover_prev As Single
            Dim cn_grassa As Single
            Dim cn_grass_cover As Single

            cn_grassa = h_data(i_soilh, icn)
            cn_grass = cncorra(i_soilh)
            Dim cn_grass_c, cn_grass_d As Single

            cn_grass_c = cncorrb(i_soilh)
            cn_grass_d = cncorrc(i_soilh)
            ' Curve number under grass falls with percent cover. For soil 1 at frac_area_grass =
            ' 0.5: 77 × exp(−0.0208 × 50 + 0.0001916 × 2500) = 77 × 0.571 ≈ 43.9.
            cn_grass_poor_cover_prev = cn_grass * Math.Exp(cn_grass_c * frac_area_grass * 100 + cn_grass_d * frac_area_grass * frac_area_grass * 10000)

            ' factor_grass blends the two values: 0 keeps the h_data value, and 1 gives the
            ' cover-based value.
            cn_grass_cover = cn_grassa + _
                                (cn_grass_poor_cover_prev - cn_grassa) * factor_grass

            If (i_option_tillage = 0) Then
                cn2 = cn_grass_cover
            Else
                ' With tillage, days outside the grass window in code_grass take the
                ' tillage-settling value. Grass days keep the grass value.
                If (code_grass(doy) = 0) Then ' fallow period
                    cn2 = cn_var_amc
                Else
                    cn2 = cn_grass_cover
                End If
            End If
        End If

        ' Example: cn2 = 80 gives cn3 = 87.3 and cn1 = 66.5. cn3 is capped at 100 and cn1 floored
        ' at 0.
        cn3 = min(100.0, 3.3 + 1.05 * cn2)
        cn1 = max(0.0, -4.7 + 0.89 * cn2)
    End Sub

    ''' <summary>
    ''' Splits the day's rain into canopy interception prei and soil input precip_soil, and adds the
    ''' rain energy of the soil part to cum_ecr.
    ''' </summary>
    Public Sub rainfall_part()

        ' rainfall partitioning
        ' intercepted water
        Dim a, b, c As Single 'local variables for coefficients

        ' Interception saturates as rain grows. Example: lai = 2, gc_tree = 0.5 and rain = 10 give
        ' a = 4, b = 3.16 and c = 4.61, so prei = 3.16 × 0.886 × 0.5 ≈ 1.40 mm and precip_soil ≈
        ' 8.6 mm.
        If (gc_tree > 0.0 And rain > 0.0) Then
            a = lai / gc_tree
            b = 0.49 * a + 1.2
            c = 2.41 + 0.55 * a

            ' estimating rainfall intercepted by trees [mm]
            prei = b * (1.0 - Math.Exp(-rain / c)) * gc_tree
        Else
            prei = 0.0
        End If

        precip_soil = rain - prei

        Dim ecr As Single
        ' The energy term comes from the rain that reaches the soil, for example 1.4 mm gives
        ' about 13.4. It is only accumulated here and drives tillage settling in cncalc.
        ecr = 6.82 * precip_soil ^ 1.998

        ' cum_ecr only grows here, so every call raises the settling that cncalc applies.
        cum_ecr = cum_ecr + ecr

    End Sub

    ''' <summary>
    ''' Computes the SCS runoff for soil column lll into rate_runoff(lll). It uses precip_soil from
    ''' rainfall_part and cn1, cn2 and cn3 from cncalc.
    ''' </summary>
    Public Sub runoff(lll As Integer)

        ' SCS-CN method
        Dim swfrac1, swfrac2 As Single
        Dim wamc As Single
        Dim s As Single
        Dim pr_appe As Single

        swfrac1 = 0.0
        swfrac2 = 0.0
        ' Weighted by wf across layers: swfrac1 measures how far water sits between dul and sat,
        ' and swfrac2 how far it sits between ll and dul.
        For ii = 1 To n_layer
            swfrac1 = swfrac1 + ((swc(ii, lll) - dul(ii)) / (sat(ii) - dul(ii))) * wf(ii)
            swfrac2 = swfrac2 + ((swc(ii, lll) - ll(ii)) / (dul(ii) - ll(ii))) * wf(ii)
        Next ii

        ' Above field capacity on average, the number moves from cn2 toward cn3. Otherwise it
        ' moves from cn1 toward cn2.
        If (swfrac2 > 1.0) Then
            wamc = cn2 + (cn3 - cn2) * swfrac1
        Else
            wamc = cn1 + (cn2 - cn1) * swfrac2
        End If

        ' A zero curve number is raised to 0.99 so that 100 / wamc below stays finite.
        If (wamc = 0.0) Then
            wamc = 0.99
        End If

        ' Example: wamc = 80 gives s = 254 × 0.25 = 63.5 mm. Rain on the soil must then exceed 0.2
        ' × s = 12.7 mm before any runoff occurs.
        If (wamc < 100) Then
            s = 254.0 * ((100.0 / wamc) - 1.0) ' in mm

            ' precipitation excedent
            pr_appe = precip_soil - 0.2 * s

            ' With precip_soil = 30 mm and s = 63.5 mm, runoff = 17.3² / (30 + 50.8) ≈ 3.70 mm.
            If (pr_appe > 0) Then
                rate_runoff(lll) = ((pr_appe * pr_appe) / (precip_soil + 0.8 * s))
            Else
                rate_runoff(lll) = 0
            End If

        Else
            ' A curve number of 100 or more means no retention, so all rain reaching the soil runs
            ' off.
            rate_runoff(lll) = precip_soil
        End If

    End Sub

End Module
