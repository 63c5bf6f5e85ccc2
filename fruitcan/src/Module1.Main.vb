' Runs a daily orchard simulation from a run-options file to yearly output files. Main reads a
' key,value options file, builds the working directory path, reads the weather, inputs, parameters
' and initial tree and soil state, and opens the output files. It then steps one day at a time
' from date_start to date_end through weather, light interception, phenology, carbon supply, water
' balance, allocation, grass, frost and management events, and writes the daily outputs. Each 31
' December it writes the annual results and resets the yearly sums. All these routines share
' module-level state, so the order of calls inside the daily loop carries each day's values from
' one step to the next.
Option Strict Off
Option Explicit On

Imports System.IO
Imports Microsoft.VisualBasic.FileIO.FileSystem

Partial Module Module1
    ''' <summary>
    ''' Entry point: sets the constants, loads every input in a fixed order, then runs the day loop
    ''' until xdate passes date_end, and finally closes the log opened by create_output_files.
    ''' </summary>
    Sub Main()

        Dim pruning_percent As Single

        ' These three constants are set before any reader runs, so the routines called later can
        ' rely on them.
        patm = 103
        pi = 3.14159265358979
        n_zones = 3

        ' The options file is found relative to the current directory: with no command-line
        ' argument it is input_options_run.txt, otherwise the argument is joined to the current
        ' directory as a relative file name.
        mydir = CurDir()
        dirfile = mydir & "\input_options_run.txt"
        strcommand = mydir & "\" & Command()
        If Command() = "" Then
            ffile = mydir & "\input_options_run.txt"
        Else
            ffile = strcommand
        End If

        'Read input_options_run file
        Dim allLines_input_options() As String = IO.File.ReadAllLines(ffile)
        ' Each line must hold at least "key,value"; both fields are trimmed, and the keys read
        ' below must all be present in the file.
        For i_row = 0 To allLines_input_options.Length - 1
            Dim file_content_input_options() = allLines_input_options(i_row).Split(",")
            Dim key_options = Trim(file_content_input_options(0))
            Dim value_options = Trim(file_content_input_options(1))
            input_options_data.Add(key_options, value_options)
        Next
        name_species = input_options_data("name_species")
        soil_file = input_options_data("soil_file")
        weather_file = input_options_data("weather_file")
        cultivar_name = input_options_data("cultivar_name")
        work_dir = input_options_data("work_dir")
        run_name = input_options_data("run_name")

        'read all input files
        work_dir_complete = CurDir() & "\out\" & name_species & "\" & work_dir


        Dim directory As String = work_dir_complete
        ' All files matching input*.dat in the working directory are joined into one text file for
        ' the run; AppendAllText adds to any file of that name already there rather than replacing
        ' it.
        Dim files As String() = System.IO.Directory.GetFiles(directory, "input*.dat")
        For Each f As String In files
            IO.File.AppendAllText(work_dir_complete & "\input _" & run_name & ".txt", IO.File.ReadAllText(f), System.Text.Encoding.Default)
        Next

        Call read_weather_dt()
        Call read_inputs()
        ' Grass option 2 sets up the grass at the start; option 1 only turns on the daily grass
        ' steps further down, through the i_option_grass > 0 test.
        If i_option_grass = 2 Then
            'grass model for multispecies simulations
            'other option of grass is only for olive, where grass is optional
            Call grass_initial()
        End If

        Call read_parameters()
        Call read_parameters_pollinator()

        ' Olive has its own readers and routines throughout the loop; every other species takes
        ' the generic path.
        If name_species = "olive" Then
            Call read_tree_initial_olive()
        Else
            Call read_tree_initial()
        End If
        Call read_soil_initial()
        Call create_output_files()

        Call start_variables()

        Call reset_roots()

        ' delt is the length of one sub-daily period in hours, e.g. n_period_day = 24 gives 1 h
        ' and 48 gives 0.5 h.
        delt = 24 / n_period_day
        n_year_1 = date_start.Year
        n_year = date_end.Year - date_start.Year + 1
        end_season_day = 31
        end_season_month = 12
        ' A positive latitude takes the first pair of days of year and any other latitude takes
        ' the second, so the fall and spring markers swap between hemispheres.
        If latitude_deg > 0 Then
            start_fall_day = 274
            start_spring_day = 80
        Else
            start_fall_day = 91
            start_spring_day = 262
        End If

        ' i_year is the year index counted from n_year_init; inside the loop it is recomputed from
        ' iyearsim, so the two stay in step as years pass.
        i_year = n_year_1 - n_year_init

        xdate = date_start
        xdatem1 = date_start.AddDays(-1)
        start_day_of_month = date_start.Day
        iyearsim = 1
        ' One pass is one calendar day; xdate only moves forward by one day at the bottom of the
        ' loop.
        Do Until xdate > date_end

            ' Option 1 keeps the CO2 value ca as it is; any other option recomputes it each day
            ' from the calendar year through co2_year.
            If i_option_co2 <> 1 Then ca = co2_year(xdate.Year)
            calendar_year = xdate.Year
            i_year = iyearsim + n_year_1 - n_year_init - 1

            doy = xdate.DayOfYear
            ' The first day inside the 30-day window that starts at start_fall_day sets fall and
            ' resets the chill sum cum_cp to zero; later days in the window leave both alone, and
            ' fall stays True until the day of year equals start_spring_day.
            If doy >= start_fall_day And doy < start_fall_day + 30 Then
                If fall = False Then
                    fall = True
                    cum_cp = 0
                End If
            End If
            If doy = start_spring_day Then fall = False

            dayl = daylength(latitude_deg, doy)
            rext = rs_extra(latitude_deg, doy)
            ' With one weather record per day the daily values are read directly and w_hour builds
            ' the hourly series; otherwise subday_data rebuilds the daily values from the
            ' sub-daily records.
            If data_per_day = 1 Then
                tmax = meteo_dict(xdate).Item("tmax")
                tmin = meteo_dict(xdate).Item("tmin")
                solrad = meteo_dict(xdate).Item("solrad")
                emedio = meteo_dict(xdate).Item("vp")
                wind_medio = meteo_dict(xdate).Item("wind")
                rain = meteo_dict(xdate).Item("rain")
                Call w_hour()

            Else
                Call subday_data()

            End If

            Call et0_pm_fao()
            ' With no leaf area there is nothing to intercept light, so qd is set to zero and the
            ' shading step is skipped.
            If lai > 0 Then
                Call qd_shading()
            Else
                qd = 0
            End If
            ' Intercepted PAR is taken as 0.45 of the daily solar radiation, scaled by the
            ' intercepted fraction qd.
            par_interc_day = qd * solrad * 0.45

            If i_option_phenol = 1 Then
                If name_species = "olive" Then
                    Call phenol_olive()
                Else
                    Call phenol()
                End If
            End If

            Call carbon_supply()
            Call water_balance()

            ' Frost bands are exclusive, so each day counts at most once: e.g. tmin = -3 only adds
            ' to the mild count, and tmin = -6 only to the severe count.
            If f_stage = 2 Then
                If tmin < -5 Then
                    n_severe_frost_bb = n_severe_frost_bb + 1
                ElseIf tmin < -2.5 Then
                    n_mild_frost_bb = n_mild_frost_bb + 1
                ElseIf tmin < 0 Then
                    n_frost_bb = n_frost_bb + 1
                End If
            End If

            ' During f_stage 3, pollen hours are added up and heat and frost days are counted in
            ' bands that exclude each other, as in the f_stage 2 counts above.
            If f_stage = 3 Then
                Call pollination()
                If tmax > 42 Then
                    n_severe_heat = n_severe_heat + 1
                ElseIf tmax > 38 Then
                    n_mild_heat = n_mild_heat + 1
                ElseIf tmax > 34 Then
                    n_heat = n_heat + 1
                End If

                If tmin < -5 Then
                    n_severe_frost = n_severe_frost + 1
                ElseIf tmin < -2.5 Then
                    n_mild_frost = n_mild_frost + 1
                ElseIf tmin < 0 Then
                    n_frost = n_frost + 1
                End If
            End If


            ' The fruit number is set only on the exact date stored for stage 4 of the current
            ' simulation year; outside olive, a False flower_status sets it to zero.
            If xdate = fstage(iyearsim, 4) Then
                If name_species = "olive" Then
                    calculate_N_FRUIT_olive()
                Else
                    If flower_status = True Then
                        calculate_n_fruit()
                    Else
                        n_fruit = 0
                    End If
                End If
            End If


            ' The bounds are strict, so a stage exactly 4 or 5 does not update the fruit factors.
            If xstage > 4 And xstage < 5 Then Call calculate_factors_nfruit()

            ' v_stage 3 halves factor_aging; every other stage uses 1.
            If v_stage = 3 Then
                factor_aging = 0.5
            Else
                factor_aging = 1
            End If


            ' iyearsim is the simulation year, so the stage-5 day of year is looked up for the
            ' current year.
            If doy = i_date_jstage(iyearsim, 5) Then
                n_fruit = n_fruit * t_factor_nfruit
            End If

            ' Assimilate partition
            If name_species = "olive" Then
                Call allocation_olive()
            Else
                Call allocation()
            End If

            Call rate_decomposition()

            If i_option_grass > 0 Then
                Call grass_misc()

                ' Events other than "sowing" and "mowing" are handled as a herbicide application.
                If grass_dates_dict.ContainsKey(xdate) Then
                    If grass_dates_dict(xdate) = "sowing" Then
                        Call start_grass()
                    ElseIf grass_dates_dict(xdate) = "mowing" Then
                        Call op_mow()
                    Else
                        herbicide_kill = True
                        tt_after_herbicide = 0
                        factor_grass = 0
                        ' The green grass LAI is spread over the herbicide kill thermal time, e.g.
                        ' 1.5 over 150 gives 0.01 per unit of thermal time; this must run before
                        ' op_herbicide sets lai_grass_green to zero.
                        sen_herbicide_per_tt = lai_grass_green / tt_herbicide_kill
                        Call op_herbicide()
                    End If

                End If
                ' Thermal time after the herbicide keeps adding up while herbicide_kill stays
                ' True; without a kill in progress the senescence rate is held at zero.
                If herbicide_kill = True Then
                    tt_after_herbicide = tt_after_herbicide + thermal_time_day_x(tmax, tmin, tbase_grass)
                Else
                    sen_herbicide_per_tt = 0
                End If
            End If

            Call frost_leaf()


            If harvest_dict.ContainsKey(xdate) Then
                pc_harvest = Val(harvest_dict.Item(xdate))
                Call harvest()
            End If

            If thinning_dict.ContainsKey(xdate) Then
                f_fruit_after_thinning = Val(thinning_dict.Item(xdate))
                ' The thinning value is the percentage of fruit kept, e.g. 60 turns 200 fruits
                ' into 120.
                n_fruit = n_fruit * f_fruit_after_thinning / 100
            End If

            If pruning_dict.ContainsKey(xdate) Then
                pruning_percent = Val(pruning_dict.Item(xdate))
                Call pruning(pruning_percent)
            End If

            ' A tillage date only resets cum_ecr to zero.
            If tillage_dict.ContainsKey(xdate) Then
                cum_ecr = 0
            End If

            ' Daily accounting and output come before the cumulative sums, so each written day
            ' shows that day's values and not the year-end reset.
            Call accounting()
            Call write_daily_output()

            Call sum_cumulative_values()

            ' The annual steps run in this order so the ratios and growth update use the full-year
            ' sums before start_year sets them back to zero.
            If xdate.Day = end_season_day And xdate.Month = end_season_month Then
                Call accounting_water()

                Call annual_ratios()
                Call update_year_growth()
                Call write_annual_output()
                Call start_year()
                iyearsim = iyearsim + 1
                age = age + 1
                ' With i_option_dynamic = 0 each year starts again from the initial tree: age goes
                ' back to age_start, the stored tree data are cleared, the initial files are read
                ' again, and the roots are reset.
                If i_option_dynamic = 0 Then
                    age = age_start
                    tree_initial_data.Clear()
                    If name_species = "olive" Then
                        Call read_tree_initial_olive()
                    Else
                        Call read_tree_initial()
                    End If
                    Call reset_roots()
                End If

            End If
            xdate = xdate.AddDays(1)
        Loop
        ' Closes the log file number 98 opened by create_output_files.
        FileClose(98)

    End Sub

    ''' <summary>
    ''' Adds the day's pollen hours to n_hours_pollen from the hourly weather arrays of the current
    ''' day.
    ''' </summary>
    Sub pollination()
        '**************************************************************************
        '**************************************************************************
        '** Pollen transported by wind
        Dim trap As Single, base As Integer, n_days As Single
        Dim pollen_j_day As Single, effective_rain As Single
        ' base is the number of periods per hour, e.g. 48 periods per day gives 2; it converts
        ' between periods and hours.
        base = n_period_day / 24

        For j_hour = 1 To n_period_day
            ' n_days counts sunlit periods in hours: each period with radiation adds 1/base.
            If rs_h(j_hour) > 0 Then
                n_days = n_days + 1 / base
            End If

            ' A period counts for pollen only with radiation above 150, wind below 6 and the
            ' vapour pressure to saturation ratio between 0.22 and 0.7; the temperature response
            ' t_trap then sets its weight.
            If rs_h(j_hour) > 150 And u2_h(j_hour) < 6 And (e_h(j_hour) / es(tair_h(j_hour))) < 0.7 And e_h(j_hour) / es(tair_h(j_hour)) > 0.22 Then
                trap = t_trap(t1_pollen, t2_pollen, t3_pollen, t4_pollen, tair_h(j_hour))
            Else
                trap = 0
            End If

            pollen_j_day = pollen_j_day + trap
        Next j_hour

        ' For grapevine and olive, pollen hours are all sunlit hours, whatever the wind, radiation
        ' or humidity: n_days counts them in hours, so times base gives periods.
        If name_species = "grapevine" Or name_species = "olive" Then
            pollen_j_day = n_days * base
        End If


        ' Rain above 20 removes the day's contribution, rain of 10 or less keeps all of it, and
        ' between the two the share falls linearly.
        If rain > 20 Then
            effective_rain = 0
        ElseIf rain > 10 Then
            effective_rain = 1 - (rain - 10) / 10
        Else
            effective_rain = 1
        End If

        ' The pollen periods are turned into hours by dividing by base, after the rain share: e.g.
        ' rain 15 gives 1 - 5/10 = 0.5, so half the day's hours are added.
        n_hours_pollen = n_hours_pollen + (effective_rain * pollen_j_day / base)

    End Sub

    ''' <summary>
    ''' Sets n_fruit for olive from leaf amount in grolf(2); it resets yield and n_fruit first, so
    ''' with no leaves or a tree younger than age_start_flowering the fruit number stays zero.
    ''' </summary>
    Sub calculate_N_FRUIT_olive()
        Dim flo As Single, lai_i As Single, fi As Single
        yield = 0
        n_fruit = 0
        If grolf(2) = 0 Then

        Else

            ' lai_i is grolf(2) times sla divided by twice the single-leaf area.
            lai_i = grolf(2) * sla / (2 * area_single_leaf)  'kg/m2 

            n_fruit_max = lai_i * ratio_flowers_nodes * ratio_fruits_flowers

            ' Only trees that have reached age_start_flowering set fruits; n_fruit is the maximum
            ' scaled by chilling_factor_fruit.
            If age >= age_start_flowering Then

                flo = 1 '1 for not excluding any year
                n_fruit = chilling_factor_fruit * n_fruit_max
                If lai_i = 0 Then
                    fi = 0
                Else
                    fi = n_fruit / lai_i
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the daily weather values and the hourly radiation arrays from sub-daily records in
    ''' meteo_dict for the current xdate.
    ''' </summary>
    Sub subday_data()
        Dim jhr As Integer
        Dim mtime_now As Date
        Dim xlatr As Single
        Dim hours As Single, minutes As Single, sum_rain As Single
        Dim epart As Single, xx As Integer, int_cos As Single
        Dim thetam As Single, hour_angle As Single, sinbet As Single, cosbet As Single, anginc As Single
        ' "xlatr" latitude in radians
        ' "thetam" time of day, hours after midnight
        ' "hour_angle" hour angle, radians
        ' "sinbet" sine of solar elevation
        ' "anginc" solar zenith angle

        Dim delt_minutes As Double

        ' Period length in minutes, e.g. 48 periods per day gives 30 minutes.
        delt_minutes = 1440 / n_period_day
        xlatr = latitude_deg * pi / 180
        dayl = daylength(latitude_deg, doy)
        xs0d = rs_extra(latitude_deg, doy) * 1000000.0F
        ' Daily extraterrestrial radiation is scaled by 1e6 here, so xs0d and the hourly rs_h
        ' values passed to radiacion_r use the same scale.
        int_cos = int_cos_tet(latitude_deg, doy)

        emedio = 0
        solrad = 0
        wind_medio = 0.0
        ' tmax and tmin start far outside any air temperature so the first period replaces both.
        tmax = -90.0F
        tmin = +100.0F
        sum_rain = 0.0F
        mtime_now = xdate
        For jhr = 1 To n_period_day
            ' The time is advanced before the lookup, so the first record read is one period after
            ' midnight and the last is midnight at the end of the day; each of those times must be
            ' a key in meteo_dict.
            mtime_now = mtime_now.AddMinutes(delt_minutes)
            hours = Int(mtime_now.TimeOfDay.TotalMinutes / 60.0F)
            minutes = mtime_now.TimeOfDay.TotalMinutes - hours * 60
            ' The hourly air temperature is taken from the "tmax" column of each sub-daily record.
            tair_h(jhr) = meteo_dict(mtime_now).Item("tmax")
            u2_h(jhr) = meteo_dict(mtime_now).Item("wind")
            e_h(jhr) = meteo_dict(mtime_now).Item("vp")
            rs_h(jhr) = meteo_dict(mtime_now).Item("solrad")

            If tair_h(jhr) > tmax Then tmax = tair_h(jhr)
            If tair_h(jhr) < tmin Then tmin = tair_h(jhr)
            ' Each period's radiation times its length in seconds (delt h times 3600), divided by
            ' 1e6, is added to the daily total; wind and vapour pressure are averaged over all
            ' periods.
            solrad = solrad + rs_h(jhr) / 1000000.0 * delt * 3600.0
            wind_medio = wind_medio + u2_h(jhr) / n_period_day
            emedio = emedio + e_h(jhr) / n_period_day

            sum_rain = sum_rain + meteo_dict(mtime_now).Item("rain")

            ' Only periods with radiation above 10 add to the daytime vapour pressure deficit,
            ' which is then the mean of es minus e over those periods.
            If rs_h(jhr) > 10.0F Then
                epart = epart + es(tair_h(jhr)) - e_h(jhr)
                xx = xx + 1
            End If
        Next jhr

        vpd_dayt = epart / xx

        For jhr = 1 To n_period_day
            ' thetam is the middle of each period in hours, e.g. with 24 periods the first is 0.5
            ' h.
            thetam = (jhr - 0.5) / n_period_day * 24
            ' The hour angle turns 15 degrees per hour from solar noon, e.g. 0.5 h gives -172.5
            ' degrees.
            hour_angle = (thetam - 12.0F) * 15.0F * pi / 180
            ' sinbet = sin(solar elevation)
            sinbet = Math.Sin(xlatr) * Math.Sin(decr) + Math.Cos(xlatr) * Math.Cos(decr) * Math.Cos(hour_angle)

            ' anginc is atan(cos/sin) of the elevation, i.e. the zenith angle; with the sun at or
            ' below the horizon it is set to pi/2.
            If sinbet > 0 Then
                cosbet = Math.Sqrt(1.0 - sinbet ^ 2)
                anginc = Math.Atan(cosbet / sinbet)
            Else
                anginc = pi / 2.0F
            End If

            Dim par_loc As Single, par_dif As Single, nir_dir As Single, nir_dif As Single

            par_loc = 0
            par_dif = 0
            nir_dir = 0
            nir_dif = 0
            ' A zenith angle of pi/2 skips radiacion_r, so night periods keep all four direct and
            ' diffuse PAR and NIR values at zero.
            If anginc < pi / 2.0F Then
                ' radiacion calcula la radiación par y nir directa y difusa
                radiacion_r(anginc, xs0d, rs_h(jhr), int_cos, par_loc, par_dif, nir_dir, nir_dif)
            End If
            pardr_h(jhr) = par_loc
            pardf_h(jhr) = par_dif
            nirdr_h(jhr) = nir_dir
            nirdf_h(jhr) = nir_dif

        Next jhr

        ' Daily rain is the sum of all the sub-daily records.
        rain = sum_rain

    End Sub

    ''' <summary>
    ''' Herbicide moves all grass biomass to the dead pool, adds dead roots at 0.3 of that biomass,
    ''' and sets all grass LAI to zero, while grass_exist is left as it is.
    ''' </summary>
    Sub op_herbicide()
        biomass_grass_dead = biomass_grass
        root_grass_dead = 0.3 * biomass_grass
        biomass_grass = 0
        lai_grass = 0
        lai_grass_green = 0
        lai_grass_senesc = 0
    End Sub

    ''' <summary>
    ''' Under grass option 2 mowing moves the biomass to the dead pool with 0.3 of it as dead roots
    ''' and leaves LAI unchanged; under the other options it removes the grass, which stays absent
    ''' until grass_exist is set True again.
    ''' </summary>
    Sub op_mow()
        If i_option_grass = 2 Then
            biomass_grass_dead = biomass_grass
            root_grass_dead = 0.3 * biomass_grass
            biomass_grass = 0
        Else
            biomass_grass_dead = 0
            root_grass_dead = 0
            lai_grass = 0
            lai_grass_green = 0
            lai_grass_senesc = 0
            grass_exist = False
        End If

    End Sub

    ''' <summary>
    ''' Grows the grass only while grass_exist is True; otherwise the grass LAI and net
    ''' photosynthesis are held at zero for the day.
    ''' </summary>
    Sub grass_misc()
        If grass_exist = True Then
            Call growth_grass()
        Else
            lai_grass = 0
            lai_grass_green = 0
            lai_grass_senesc = 0
            net_phot_grass = 0
        End If

    End Sub
    ''' <summary>
    ''' Reads initial soil water and root length density per layer and derives the initial fine root
    ''' weights per layer and zone.
    ''' </summary>
    Sub read_soil_initial()
        Dim sum As Single, k As Integer


        'read Soil variables
        sum = 0

        Dim allLines_soil() As String = IO.File.ReadAllLines(work_dir_complete & "\input_soil_init.txt")
        ' The first line is a header; each later row i_row is soil layer i_row with water content
        ' in column 1 and root length density of zones 1 and 2 in columns 2 and 3.
        For i_row = 1 To allLines_soil.Length - 1
            Dim file_content() = allLines_soil(i_row).Split(",")
            swc(i_row, 1) = Val(file_content(1))
            rlv(i_row, 1) = Val(file_content(2))
            rlv(i_row, 2) = Val(file_content(3))

            ' Zone 3 copies zone 1 for both water and roots, and the initial root arrays match the
            ' current ones.
            swc(i_row, 2) = swc(i_row, 1)
            swc(i_row, 3) = swc(i_row, 1)
            rlv(i_row, 3) = rlv(i_row, 1)
            rlv_init(i_row, 1) = rlv(i_row, 1)
            rlv_init(i_row, 2) = rlv(i_row, 2)
            rlv_init(i_row, 3) = rlv_init(i_row, 1)
            ' Calculate root weights from root lengths using inputs rwu and sprlen
            For k = 1 To 3
                ' Root weight is zone area share times layer thickness times root length density
                ' divided by specific root length.
                wfroots(i_row, k) = frac_area(k) * dlayr(i_row) * rlv(i_row, k) / specific_root_length
                grofra(i_row, k) = wfroots(i_row, k)
                sum = sum + wfroots(i_row, k)
            Next
            ' Calculate total root depth
            If rlv(i_row, 1) > 0 Then root_depth = root_depth + dlayr(i_row)

            ' These initial weights use the same formula on arrays holding the same values, so
            ' sum_wfrootst_init adds the same amounts as sum; it adds to its current value and is
            ' not reset here, nor is root_depth.
            For k = 1 To 3
                wfroots_init_cell(i_row, k) = frac_area(k) * dlayr(i_row) * rlv_init(i_row, k) / specific_root_length
                sum_wfrootst_init = sum_wfrootst_init + wfroots_init_cell(i_row, k)
            Next
        Next
        wfrootst_init = sum
        wfrootst = wfrootst_init
    End Sub

    ''' <summary>
    ''' Returns atmospheric CO2 for a year under options 0, 3 and 4; e.g. option 0 for 2000 gives
    ''' 316 + 0.88*40 + 0.0119*1600 = 370.24.
    ''' </summary>
    Function co2_year(ByVal n_ano As Integer)
        Dim co2_aa As Object

        If i_option_co2 = 0 Then
            co2_aa = 316.0 + 0.88 * (n_ano - 1960) + 0.0119 * (n_ano - 1960) ^ 2.0
        End If

        If i_option_co2 = 3 Then
            co2_aa = 281.4052 + 261.5222 / ((1 + Math.Exp(-((n_ano - 2054.2036) / 14.1082))) ^ (0.2835))

        End If

        If i_option_co2 = 4 Then
            co2_aa = 1964.6597 - 1687.2882 / (1 + (Math.Exp(-((n_ano - 2178.0257) / -47.8016)))) ^ (2.656)
        End If

        co2_year = co2_aa
    End Function

    ''' <summary>
    ''' Removes the same share of LAI and leaf mass when tmin falls below tx_frost_leaf; the share
    ''' grows linearly to 1 at t0_frost_leaf, e.g. tx = -2, t0 = -6, tmin = -4 gives (-2 + 4)/(-2 +
    ''' 6) = 0.5.
    ''' </summary>
    Sub frost_leaf()

        Dim factor_daily_frost_leaf As Single, foliage_loss As Single

        If tmin < tx_frost_leaf Then
            factor_daily_frost_leaf = (tx_frost_leaf - tmin) / (tx_frost_leaf - t0_frost_leaf)
        Else
            factor_daily_frost_leaf = 0
        End If

        ' The share is capped at 1, so frost colder than t0_frost_leaf cannot remove more than all
        ' the leaves.
        If factor_daily_frost_leaf > 1 Then
            factor_daily_frost_leaf = 1
        End If

        ' leaf_fall_frost keeps the day's removed leaf mass, and zero on days without frost
        ' damage.
        If factor_daily_frost_leaf > 0 Then
            foliage_loss = lai * factor_daily_frost_leaf
            leaf_fall_frost = wleaf * factor_daily_frost_leaf

            lai = lai - foliage_loss
            wleaf = wleaf - leaf_fall_frost
        Else
            leaf_fall_frost = 0
        End If
    End Sub

    ''' <summary>
    ''' Sets the glucose sums and fruit counters to zero once before the day loop; t_factor_nfruit
    ''' starts at 1 so the stage-5 scaling has no effect unless it is changed.
    ''' </summary>
    Sub start_variables()
        sum_output_glucose = 0
        sum_input_glucose = 0
        sum_glucose_use = 0
        n_fruit_max = 0
        n_fruit = 0
        lai_max = 0
        t_factor_nfruit = 1

    End Sub

    ''' <summary>
    ''' Adds the day's water and carbon terms to the yearly sums, which start_year sets back to zero
    ''' on 31 December.
    ''' </summary>
    Sub sum_cumulative_values()
        sum_irrigation = sum_irrigation + riego
        sum_et = sum_et + et
        sum_ep_tree = sum_ep_tree + ep_tree
        sum_ep_tree_max = sum_ep_tree_max + ep_tree_max
        sum_e_soil = sum_e_soil + e_soil
        sum_runoff = sum_runoff + runoftot
        sum_rain_interc = sum_rain_interc + prei
        ' Sum the incoming rain
        sum_rain = sum_rain + rain
        ' Sum the drainage
        sum_drainage = sum_drainage + draintot
        ' Sum the PAR intercepted
        sum_interc_par = sum_interc_par + par_interc_day
        ' Sum the PET
        sum_et0 = sum_et0 + et0pm
        ' Sum understory grass Ep over the orchard area
        sum_ep_grass = sum_ep_grass + ep_grass * frac_area_grass
        sum_nee = sum_nee + co2_flux_eddy

        ' The carbon terms are scaled by 44/30, and heterotrophic respiration by 44/12, before
        ' they are summed.
        sum_gross_phot = sum_gross_phot + gross_phot * 44.0F / 30

        sum_resp_m = sum_resp_m + resp_m * 44.0F / 30

        sum_resp_g = sum_resp_g + resp_g * 44.0F / 30

        sum_resp_h = sum_resp_h + resp_h * 44.0F / 12

        sum_net_phot_grass = sum_net_phot_grass + net_phot_grass * 44.0F / 30 * frac_area_grass

    End Sub

    ''' <summary>
    ''' Sets qd, the day's fraction of incident PAR intercepted, from hourly shading of spheroid
    ''' trees or hedgerows.
    ''' </summary>
    Sub qd_shading()
        ' orchard_type - Type of orchard = 'spheroid' if the trees are assumed to be spherical 'hedgerow' if they are in the form of a long almost two-planes hedgerow
        ' ddy - Orchard dimensions (2D version, [m])
        ' ddx - Orchard dimensions (2D version, [m])
        ' apardir_h - Absorved PAR by sunlit leaves at every hour [W m-2]
        ' apardif_h - Vector with the amount of diffuse PAR absorved by the foliage at every hour - (Spheroid version) [W m-2]
        ' pardr_h - Vector with the amount of direct PAR incident at every hour [W m-2]
        ' pardf_h - Vector with the amount of diffuse PAR incident at every hour [W m-2]
        ' pardf_interc - Diffuse PAR intercepted by the foliage, summed for the hours of the day
        ' pardr_interc - Direct PAR intercepted by the foliage, summed for the hours of the day
        ' pardf_incid - Incident diffuse PAR, summed for the hours of the day
        ' pardr_incid - Incident direct PAR, summed for the hours of the day
        ' qd - Total daily fraction of the intercepted total PAR radiation [-]

        Dim pardf_interc As Single, pardr_interc As Single, pardf_incid As Single
        Dim pardr_incid As Single, qdf01 As Single, qdr01 As Single
        Dim box_area As Single
        Dim j_hour As Integer

        pardf_interc = 0
        pardr_interc = 0
        pardf_incid = 0
        pardr_incid = 0
        box_area = 10000 / (ddx * ddy) 'transform from (m2.m-2 into m3.m-3 for volumetric bins of LAI considered (soil x vertical heigh)

        ' Any other orchard type shows a message and ends the program.
        If orchard_type <> "spheroid" And orchard_type <> "hedgerow" Then
            MsgBox("Orchard type not valid")
            End
        End If


        ' For hedgerows, shading_hedge_day runs once before the hourly loop and then shading_hedge
        ' runs for each period.
        If orchard_type = "hedgerow" Then
            Call shading_hedge_day()
        End If

        For j_hour = 1 To n_period_day
            If orchard_type = "spheroid" Then
                Call shading(j_hour)
            Else
                Call shading_hedge(j_hour)
            End If

            ' Each period's intercepted and incident PAR is turned into an energy total over its
            ' length and summed for the day.
            pardf_interc = pardf_interc + 3600 * delt * apardif_h(j_hour) / 1000000.0
            pardr_interc = pardr_interc + 3600 * delt * apardir_h(j_hour) / 1000000.0
            pardf_incid = pardf_incid + pardf_h(j_hour) * 3600 * delt / 1000000.0
            pardr_incid = pardr_incid + pardr_h(j_hour) * 3600 * delt / 1000000.0
        Next

        qdr01 = pardr_interc / pardr_incid
        qdf01 = pardf_interc / pardf_incid
        ' qd is the ratio of the day's totals, e.g. 3 intercepted over 6 incident gives 0.5.
        qd = (pardf_interc + pardr_interc) / (pardr_incid + pardf_incid)
    End Sub

    ''' <summary>
    ''' Resets the yearly sums and weather-event counts and records the start-of-year water, carbon
    ''' and biomass values against which the next year's changes are measured.
    ''' </summary>
    Sub start_year()
        sum_et = 0
        sum_ep_tree = 0
        sum_ep_tree_max = 0
        sum_e_soil = 0
        sum_rain = 0
        sum_interc_par = 0
        sum_et0 = 0
        sum_rain_interc = 0
        sum_drainage = 0
        sum_irrigation = 0
        sum_runoff = 0
        sum_ep_grass = 0
        sum_nee = 0
        sum_gross_phot = 0
        sum_resp_m = 0
        sum_resp_g = 0
        sum_resp_h = 0
        sum_net_phot_grass = 0
        n_frost = 0
        n_frost_bb = 0
        n_mild_frost = 0
        n_mild_frost_bb = 0
        n_mild_heat = 0
        n_severe_frost = 0
        n_severe_frost_bb = 0
        n_severe_heat = 0
        n_heat = 0
        ' The soil water at the year start is stored so the next year's water accounting can use
        ' the change.
        total_sw_start = total_sw()
        sum_input_glucose_init = sum_input_glucose
        yield = 0
        cum_biomass = 0
        code_post = 0
        pruning_residues = 0
        leaf_mass_cut = 0
        wood_mass_cut = 0
        pruning_wood = 0
        wcroots0 = wcroots
        c_reserve_gluc_0 = c_reserve_gluc
        t_factor_nfruit = 1
        ' Above-ground biomass at the year start includes the glucose reserve; below-ground is
        ' coarse plus fine roots.
        above_biomass_0 = wleaf + wstem + wbranch + c_reserve_gluc
        below_biomass_0 = wcroots + wfrootst
        ' The year's maximum LAI is kept as lai_max_prev before lai_max starts again from zero.
        lai_max_prev = lai_max
        lai_max = 0

    End Sub

    ''' <summary>
    ''' Loads weather, general inputs and the soil profile in this order.
    ''' </summary>
    Sub read_inputs()
        Call read_weather_dt()
        Call read_input_general()
        Call read_soil_profile()
    End Sub

    Sub read_parameters()
        Call read_parameters_tree_growth()
        Call read_parameters_partition()
        Call read_parameters_yield()
        Call read_parameters_eco()
        Call read_parameters_tree_respiration()
        Call read_parameters_farq()
        Call read_parameters_decomposition()
        Call read_parameters_tree_phenology()
    End Sub

    ''' <summary>
    ''' Fills pruning_dict with one entry per data line, keyed by date, with the value read by Main
    ''' as the pruning percent.
    ''' </summary>
    Sub read_pruning_file()
        Dim nlines As Integer
        Dim type_pruning As String
        Dim pruning_day As Date
        Dim strLine As String

        Using objReader As StreamReader = New StreamReader(work_dir_complete & "\input_pruning.txt")
            ' The first ReadLine skips the header and the second reads the first data line.
            strLine = objReader.ReadLine
            strLine = objReader.ReadLine

            Do While strLine IsNot Nothing
                Dim myarray() As String = strLine.Split(",")
                nlines = nlines + 1
                ' The text in the first column is converted implicitly to a Date, which works
                ' under Option Strict Off.
                pruning_day = myarray(0)
                type_pruning = myarray(1)
                pruning_dict.Add(pruning_day, type_pruning)
                strLine = objReader.ReadLine
            Loop
        End Using

    End Sub
    ''' <summary>
    ''' Fills grass_dates_dict with date,event pairs; every line is treated as data, with no header.
    ''' </summary>
    Sub input_grass_dates()
        'day mow in dates format
        Dim grass_date As String, grass_event As String


        Dim allLines() As String = IO.File.ReadAllLines(work_dir_complete & "\input_grass_dates.txt")

        For i_row = 0 To allLines.Length - 1

            Dim file_content() = allLines(i_row).Split(",")
            grass_date = Trim(file_content(0))
            grass_event = Trim(file_content(1))
            ' The event text is what Main compares with "sowing" and "mowing".
            grass_dates_dict.Add(CDate(grass_date), grass_event)

        Next

    End Sub
    ''' <summary>
    ''' Reads key,value lines from the cultivar's eco parameter file and takes the photosynthesis,
    ''' temperature and frost thresholds from them.
    ''' </summary>
    Sub read_parameters_eco()
        Dim value As String
        ' The path is relative to the current directory: cultivar_parameters, then species, then
        ' cultivar.
        Dim allLines() As String = IO.File.ReadAllLines("cultivar_parameters" & "\" & name_species & "\" & cultivar_name & "\input_parameters_eco.txt")

        For i_row = 0 To allLines.Length - 1
            Dim file_content() = allLines(i_row).Split(",")
            Dim key = Trim(file_content(0))
            value = Trim(file_content(1))
            eco_data.Add(key, value)
        Next

        ' Val returns 0 for text that does not start with a number, so a bad value is read as
        ' zero.
        beta1 = Val(eco_data.Item("beta1"))
        beta2 = Val(eco_data.Item("beta2"))
        rue_glucose_max = Val(eco_data.Item("rue_glucose_max"))

        t01 = Val(eco_data.Item("t01"))
        t02 = Val(eco_data.Item("t02"))
        top = Val(eco_data.Item("top"))

        tx_frost_bloom = Val(eco_data.Item("tx_frost_bloom"))
        t0_frost_bloom = Val(eco_data.Item("t0_frost_bloom"))

        tx_frost_bud = Val(eco_data.Item("tx_frost_bud"))
        t0_frost_bud = Val(eco_data.Item("t0_frost_bud"))

        tx_frost_leaf = Val(eco_data.Item("tx_frost_leaf"))
        t0_frost_leaf = Val(eco_data.Item("t0_frost_leaf"))


    End Sub

    ''' <summary>
    ''' Opens the run log and creates each output CSV with its header line when the matching
    ''' i_code_output flag is non-zero.
    ''' </summary>
    Sub create_output_files()

        ' File 98 is the run's log, where a failed check such as LAI > 10 writes its line.
        FileOpen(98, work_dir_complete & "\" & run_name & ".log", OpenMode.Output)

        ' Each writer creates a new file, so any file of that name from an earlier run is
        ' overwritten with just the header.
        If i_code_output(4) <> 0 Then
            Using myStreamWriter As System.IO.StreamWriter = New IO.StreamWriter(work_dir_complete & "\output_growth_annual_" & run_name & ".csv")
                myStreamWriter.WriteLine(
                    "year,flower_date,yield_fresh,yield_dry,lai,nfru,h_plants,v,gc_tree,wleaf,wstem,wbranch,wcroots,wfrootst,biomass,pruning_wood,sum_interc_par,yield_hi,yield_fresh_hi,n_hours_pollen,cp_season,n_frost,n_mild_frost,n_severe_frost,n_frost_bb,n_mild_frost_bb,n_severe_frost_bb,n_heat,n_mild_heat,n_severe_heat")
            End Using
        End If


        If i_code_output(10) <> 0 Then

            Using writer As StreamWriter = New IO.StreamWriter(work_dir_complete & "\output_water_annual_" & run_name & ".csv")

                writer.WriteLine(
                    "year,sum_et0,sum_et,sum_e_soil,sum_ep_tree,sum_ep_tree_max,sum_rain_interc ,sum_rain,sum_drainage,sum_irrigation," &
                    "sum_runoff,sum_ep_grass")

            End Using
        End If


        If i_code_output(8) <> 0 Then

            Using writer As StreamWriter = New IO.StreamWriter(work_dir_complete & "\output_ratios_annual_" & run_name & ".csv")
                writer.WriteLine("year,hi,rue_fruit,wue_b_ep,wue_yield_et")
            End Using
        End If

        If i_code_output(5) <> 0 Then

            Using writer As System.IO.StreamWriter = New IO.StreamWriter(work_dir_complete & "\output_growth_daily_" & run_name & ".csv")
                'writing in csv
                writer.WriteLine(
                    "date,f_stage,wleaf,wstem,wbranch,wcroots,wfrootst,wfruit,c_reserve_gluc,wbranch_active,wcroots_active,lai,qd,gc,tree_volume,gross_phot,gross_phot_fruit,growthrespiration,resp_m,co2_resp_h,co2_net_grass_phot")
            End Using
        End If

        If i_code_output(7) <> 0 Then

            'file with stages
            Using writer As System.IO.StreamWriter = New IO.StreamWriter(work_dir_complete & "\output_phenology_daily_" & run_name & ".csv")
                writer.WriteLine("date,veg_stage,fruit_stage,pheno_stage_real,Chill_portions,sumdtt_stage5")
            End Using
        End If

        If i_code_output(11) <> 0 Then

            Using writer As StreamWriter = New IO.StreamWriter(work_dir_complete & "\output_water_daily_" & run_name & ".csv")

                writer.WriteLine(
                    "date,etopm,e_soil,ep_tree,ep_tree_max,et,riego,rain,drainage,total_sw,total_root_length,total_runoff,ep_grass")


            End Using
        End If

        If i_code_output(9) <> 0 Then

            Using writer As StreamWriter = New IO.StreamWriter(work_dir_complete & "\output_soil_water_content_" & run_name & ".csv")
                writer.WriteLine(
                    "date,sw(1,1),sw(2,1),sw(3,1),sw(4,1),sw(5, 1),sw(6, 1),sw(7, 1),sw(8, 1),sw(9, 1),sw(10, 1),sw(1, 2),sw(2, 2),sw(3, 2),sw(4, 2),sw(5, 2),sw(6, 2),sw(7, 2),sw(8, 2),sw(9, 2),sw(10, 2),sw(1, 3),sw(2, 3),sw(3, 3),sw(4, 3),sw(5, 3),sw(6, 3),sw(7, 3),sw(8, 3),sw(9, 3),sw(10, 3)")

            End Using
        End If

        If i_code_output(12) <> 0 Then
            Using writer As StreamWriter = New IO.StreamWriter(work_dir_complete & "\output_hourly_" & run_name & ".csv")

                writer.WriteLine("date,tair,vpd,gs_sun,gs_shade,ep,net_phot,Tcanopy")

            End Using
        End If

        ' The grass daily file needs both a grass option and its own output flag.
        If i_option_grass > 0 Then
            If i_code_output(3) <> 0 Then
                Using writer As StreamWriter = New IO.StreamWriter(work_dir_complete & "\output_grass_daily_" & run_name & ".csv")
                    writer.WriteLine("date,lai_grass,lai_grass_green,lai_grass_senesc,ep_grass_over_orchard,sum_tt,root_depth_grass,swf1,swf2,biomass_grass,net_phot_grass")

                End Using
            End If
        End If

        If i_code_output(2) <> 0 Then
            Using writer As StreamWriter = New IO.StreamWriter(work_dir_complete & "\output_co2_flux_" & run_name & ".csv")

                writer.WriteLine(
                    "date,co2_flux_chamber,co2_flux_soil,co2_flux_eddy,co2_gross_phot,co2_resp_m,co2_resp_g,co2_resp_h,co2_net_grass_phot,pepe,pepe2")

            End Using
        End If
        If i_code_output(1) <> 0 Then
            Using writer As StreamWriter = New IO.StreamWriter(work_dir_complete & "\output_carbon_storage_" & run_name & ".csv")
                writer.WriteLine("year,c_labile,c_resistant,c_stable,c_tree_biomass,sum_nee,sum_gross_phot,sum_resp_m,sum_resp_g,sum_resp_h,sum_net_phot_grass")

            End Using
        End If

    End Sub

End Module
