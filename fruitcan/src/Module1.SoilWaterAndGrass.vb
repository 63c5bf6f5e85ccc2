Imports System.IO
Imports System.Math

Partial Module Module1
    ''' <summary>
    ''' Reads three "key,value" files into dictionaries, then sets the zone flags and area fractions
    ''' that later soil and carbon setup depends on.
    ''' </summary>
    Sub read_input_general()
        Dim key, value As String
        Dim i As Integer
        Dim item_orchard() As String

        'obtain general data from the orchard

        item_orchard = File.ReadAllLines(work_dir_complete & "\input_orchard.txt")
        For i = 0 To item_orchard.Length - 1
            ' Each line must be "key,value". A line without a comma, such as a blank line, fails
            ' on line(1). Text after a second comma is ignored.
            Dim line() As String = item_orchard(i).Split(",")
            key = Trim(line(0))
            value = Trim(line(1))
            orchard_data.Add(key, value)
        Next i

        latitude_deg = Val(orchard_data("latitude_deg"))
        altitude = Val(orchard_data("altitude"))
        ddx = Val(orchard_data("ddx"))
        ddy = Val(orchard_data("ddy"))
        Ca = Val(orchard_data("ca"))
        I_soilh = orchard_data("i_soilh")
        frac_area_wet_root_max = Val(orchard_data("frac_area_wet_root_max"))
        row_orien = Val(orchard_data("row_orien"))
        orchard_type = orchard_data("orchard_type")

        'read simulation data
        Dim item_simulation() As String
        item_simulation = File.ReadAllLines(work_dir_complete & "\input_options_simulation.txt")
        For i = 0 To item_simulation.Length - 1
            Dim line() As String = item_simulation(i).Split(",")
            key = Trim(line(0))
            value = Trim(line(1))
            simulation_data.Add(key, value)
        Next i
        date_start = CDate(simulation_data("date_start"))
        date_end = CDate(simulation_data("date_end"))
        ' Val returns 0 for text that does not start with a number.
        n_period_day = Val(simulation_data("n_period_day"))
        i_option_phenol = Val(simulation_data("i_option_phenol"))
        i_option_dynamic = Val(simulation_data("i_option_dynamic"))
        i_option_drainage = Val(simulation_data("i_option_drainage"))
        i_option_rlv = Val(simulation_data("i_option_rlv"))
        i_option_carbon = Val(simulation_data("i_option_carbon"))
        i_option_co2 = Val(simulation_data("i_option_co2"))
        code_output = simulation_data("code_output")
        ' code_output needs at least 12 characters, one digit flag per output. A non-digit
        ' character gives 0. E.g. "101000000000" switches on outputs 1 and 3 only.
        For i = 1 To 12
            i_code_output(i) = Val(code_output.Substring(i - 1, 1))
        Next i

        'read management data
        Dim item_management() As String
        item_management = File.ReadAllLines(work_dir_complete & "\input_options_management.txt")

        For i = 0 To item_management.Length - 1
            Dim line() As String = item_management(i).Split(",")
            key = Trim(line(0))
            value = Trim(line(1))
            management_data.Add(key, value)
        Next i

        i_option_burn = Val(management_data("i_option_burn"))
        i_option_irrig = Val(management_data("i_option_irrig"))
        i_option_tillage = Val(management_data("i_option_tillage"))
        i_option_grass = Val(management_data("i_option_grass"))

        'space heterogeneities option
        code_zone(1) = 1
        ' Zone 1 (dry) always exists. The wet zone is flagged only for irrigation option 1, and
        ' the grass zone only when grass is simulated.
        If i_option_grass > 0 Then code_zone(3) = 1 Else code_zone(3) = 0
        If i_option_irrig = 1 Then code_zone(2) = 1 Else code_zone(2) = 0

        ' read data for soil coverage input file
        If i_option_grass > 0 Then
            read_input_grass()
            If i_option_grass = 2 Then input_grass_dates()
        Else
            frac_area_grass = 0.3
        End If
        If i_option_irrig = 0 Then
            ' Without irrigation the wet fraction stays at least 0.001, so it is never zero.
            frac_area_wet = Max(frac_area_wet_root_max, 0.001)
            riego = 0.0
        End If

        If i_option_irrig = 1 Then
            read_irrig_plan()
        Else
            If i_option_irrig = 2 Then
                read_irrig_program()
                ' The program gives the wet area in percent: 35 becomes 0.35.
                frac_area_wet = frac_wet_prog / 100
            End If
        End If

        ' Baseline for the wet-fraction change test in water_balance.
        frac_area_wet_before = frac_area_wet

        ' The dry area is the remainder of the other two. E.g. wet 0.2 and grass 0.3 leave 0.5.
        frac_area(1) = 1 - frac_area_wet - frac_area_grass 'area of soil dry
        frac_area(2) = frac_area_wet         'area of soil wet
        frac_area(3) = frac_area_grass       'area of soil grass

        read_parameters_rwu()
        read_management()
        read_pruning_file()


    End Sub

    Sub read_management()
        Dim key, value As String
        Dim i As Integer
        Dim item_harvest() As String
        Dim item_tillage() As String


        item_harvest = File.ReadAllLines(work_dir_complete & "\input_harvest.txt")
        For i = 0 To item_harvest.Length - 1
            Dim line() As String = item_harvest(i).Split(",")
            key = Trim(line(0))
            value = Trim(line(1))
            ' CDate parses using the current culture settings.
            harvest_dict.Add(CDate(key), value)
        Next i

        Dim item_thinning() As String
        item_thinning = File.ReadAllLines(work_dir_complete & "\input_thinning.txt")
        For i = 0 To item_thinning.Length - 1
            Dim line() As String = item_thinning(i).Split(",")
            key = Trim(line(0))
            value = Trim(line(1))
            thinning_dict.Add(CDate(key), value)
        Next

        item_tillage = File.ReadAllLines(work_dir_complete & "\input_tillage.txt")
        For i = 0 To item_tillage.Length - 1
            Dim line() As String = item_tillage(i).Split(",")
            key = Trim(line(0))
            value = Trim(line(1))
            tillage_dict.Add(CDate(key), value)
        Next

    End Sub

    Sub read_soil_profile()
        Dim dummy As String

        'read soil parameters
        Dim sfw, sw, sdd, depth_profile, pend, dl2, r1_rluni As Single
        Dim porosity, wf_layer As Single
        Dim c_labile(30), c_resistant(30), c_stable(30) As Single
        Dim i, j As Integer
        Dim wf_before As Single = 0.0

        FileOpen(1, "soils\" & soil_file, OpenMode.Input)
        'read references
        dummy = LineInput(1)
        Input(1, salb)
        Input(1, u_e)
        Input(1, swcon)
        Input(1, cn2)
        Input(1, sfw)
        Input(1, sw)
        Input(1, sdd)
        Input(1, depth_profile)
        Input(1, pend)
        Input(1, dl2)
        Input(1, rwumx)
        Input(1, r1_rluni)
        Input(1, alfae)
        'read soil parameters layer by layer
        i = 0
        soil_depth = 0.0
        Do
            i = i + 1
            ' File layout: one header line, 13 scalar parameters, then nine values per layer until
            ' end of file. The local arrays hold at most 30 layers.
            If EOF(1) Then Exit Do
            Input(1, dlayr(i))
            Input(1, ll(i))
            Input(1, dul(i))
            Input(1, sat(i))
            Input(1, ph(i))
            Input(1, bd(i))
            Input(1, c_labile(i))
            Input(1, c_resistant(i))
            Input(1, c_stable(i))
            ksat(i) = 0.023228 * Exp(-17.53 * dul(i))
            b_soil(i) = 1.1198 * Exp(4.8294 * dul(i))
            ' Porosity from bulk density with a particle density of 2.65. E.g. bd 1.325 gives
            ' porosity 0.5, psi_e about -2.71 and clay about 0.283.
            porosity = 1.0 - bd(i) / 2.65
            psi_e(i) = -44.394 * porosity * porosity + 23.872 * porosity - 3.5509
            clay(i) = 0.0002 * Exp(14.509 * porosity)
            soil_depth = soil_depth + dlayr(i)
            ' Cumulative root weighting with depth in metres, approaching 1.016. wf(i) is the
            ' increment over the layer, so the weights sum to the curve's value at the profile
            ' bottom. E.g. two 0.15 m layers give wf(1) = 0.762 and wf(2) = 0.190.
            wf_layer = 1.016 * (1.0 - Exp(-4.16 * soil_depth / 0.45))
            wf(i) = wf_layer - wf_before
            wf_before = wf_layer
        Loop
        FileClose(1)
        ' i was incremented once more before EOF ended the loop.
        n_layer = i - 1


        For i = 1 To n_layer
            For j = 1 To 3
                ' Pools are split by zone area, so frac_area must already be set, as
                ' read_input_general does.
                c_pool_labile(i, j) = c_labile(i) * frac_area(j)
                c_pool_resistant(i, j) = c_resistant(i) * frac_area(j)
                c_pool_stable(i, j) = c_stable(i) * frac_area(j)
            Next j
        Next i
    End Sub

    ''' <summary>
    ''' Daily order: grass uptake, wet-area update, irrigation, rain and runoff, drainage, flow
    ''' between layers, evaporation, then tree uptake. Each step reads the swc left by the steps
    ''' before it.
    ''' </summary>
    Sub water_balance()
        Dim ii As Integer
        Dim swi As Single
        Dim sw_before, drainot, prect, runofft As Single
        Dim infil, infil_wet, infil_soil, mm, intercepted_water, bilwat, swb_tree As Single
        Dim soilh_1, soilh_2, drain_bf, z_ref As Single
        Dim r1, r2, header_year, cintercep As Single
        Dim sw_uptake, sw_after, sw_evap, sw_final As Single

        swi = total_sw()
        If i_option_grass > 0 And code_grass(doy) = 1 Then
            water_balance_grass()

        Else
            ep_grass = 0
        End If


        ep_tree = 0.0
        e_plant_surface = 0.0

        'the wet fraction changed: redistribute the water of the wet zone
        If frac_area_wet <> 0 And Abs(frac_area_wet - frac_area_wet_before) > 0.05 Then Call swcor(frac_area_wet, frac_area_wet_before)

        ' Baseline for the next day's comparison.
        frac_area_wet_before = frac_area_wet
        ' Irrigation is reset daily. Only the season's refill, sched_irrig or a programmed date sets it again.
        riego = 0.0

        ' irrigation events and
        ' the irrigated fraction of orchard "frac_area"

        If i_option_irrig <> 0 Then

            If i_option_irrig = 1 Then
                If i_code_irrig(doy) = 1 Then
                    sched_irrig()
                End If
                If doy = i_start_irrig Then refill_soil_water()
            Else
                If irrig_depth.ContainsKey(xdate) Then
                    riego = irrig_depth(xdate)
                    ' Programmed dates carry their own wet area in percent. All three fractions
                    ' are recomputed so they still sum to 1.
                    frac_area_wet = irrig_fwet(xdate) / 100
                    frac_area(1) = 1 - frac_area_wet - frac_area_grass 'area of soil dry
                    frac_area(2) = frac_area_wet         'area of soil wet
                    frac_area(3) = frac_area_grass       'area of soil grass
                End If

            End If
        End If

        If rain > 0 Then
            'rain water balance
            '
            'steps:
            '1. Calculate CN2
            '2. adjust for infiltration and precipitation [input rain] to obtain actual amount of water into the soil
            '3. Calculate runoff and infiltration assuming area = 1.
            '4. Ajust for area fraction

            cncalc()

            'calculate amount of rainfall over dry and wet soil depending on area fractions

            rainfall_part()

            'calculate runoff

            runoff(1)
            runoff(2)
            runoff(3)

            ' The dry-zone weight is the same remainder used for frac_area(1).
            runoftot = (1 - frac_area_wet - frac_area_grass) * rate_runoff(1) + frac_area_wet * rate_runoff(2) + frac_area_grass * rate_runoff(3)

        Else

            rate_runoff(1) = 0.0
            rate_runoff(2) = 0.0
            rate_runoff(3) = 0.0
            prei = 0.0
            runoftot = 0.0
            precip_soil = 0.0

        End If

        rate_drainage(1) = 0.0
        rate_drainage(2) = 0.0
        rate_drainage(3) = 0.0


        sw_before = total_sw()
        'calculate soil fluxes with rain and irrigation
        infil = precip_soil - rate_runoff(1)

        ' Irrigation depth refers to the whole orchard, so it is concentrated on the wet area
        ' only. E.g. 4 mm with a wet fraction of 0.2 puts 20 mm on the wet zone. A zero wet
        ' fraction gives no irrigation input.
        If riego > 0.0 And frac_area_wet > 0.0 Then mm = riego / frac_area_wet Else mm = 0.0
        infil_wet = precip_soil - rate_runoff(2) + mm
        infil_soil = precip_soil - rate_runoff(3)

        ' Fluxes are in metres of water. draine multiplies them by 1000 to get back to mm.
        flux(1, 1) = infil / 1000
        flux(1, 2) = infil_wet / 1000
        flux(1, 3) = infil_soil / 1000

        drainot = 0.0
        soilh_1 = swc(1, 1)
        sw_before = total_sw()

        draine(1)
        draine(2)
        soilh_2 = total_sw()
        draine(3)
        drain_bf = total_sw()
        '   weighted average of rates of drainage from three different zones
        draintot = (1 - frac_area_wet - frac_area_grass) * rate_drainage(1) + frac_area_wet * rate_drainage(2) + frac_area_grass * rate_drainage(3)

        'FINAL water balance

        soilh_1 = sw_before + precip_soil + riego - drain_bf - draintot - runoftot

        If draintot > 3.0 And Abs(soilh_1) > 1.0 Then Stop

        'Calculate flow of water

        watflo()

        e_soil_potential()

        soilh_1 = swc(1, 1)

        For ii = 1 To n_zones
            es_actual(ii)
        Next ii
        z_ref = h_plants + 3
        soilh_1 = swc(1, 1)
        raupach(z_ref, r1, r2, r5m)
        ' Aerodynamic conductance from the mean wind and the raupach result at 3 m above the
        ' canopy.
        ga_day = wind_medio * r5m / 1000.0
        e_plant_surface = 0.0

        evplant(header_year, e_plant_surface, cintercep)

        soilh_1 = swc(1, 1)

        ' Trees take up water only when they have leaves and wfrootst is above 2. Otherwise the
        ' stress factors are set to 1, which means no stress.
        If lai > 0.0 And wfrootst > 2.0 Then

            root_water_uptake()
        Else

            ep_tree = 0.0
            ep_tree_max = 0.0
            swdf1 = 1.0
            swdf2 = 1.0
        End If

        sw_uptake = total_sw()
        sw_after = total_sw()
        dissw()
        soilh_1 = swc(1, 1)
        sw_evap = total_sw()
        e_soil = es_act(1) * (1 - frac_area_wet - frac_area_grass) + es_act(2) * frac_area_wet + es_act(3) * frac_area_grass

        et = ep_tree + e_soil + ep_grass * frac_area_grass + e_plant_surface

        prect = precip_soil + riego
        runofft = ep_tree + e_soil + draintot + runoftot
        intercepted_water = prect - runofft
        sw_final = total_sw()
        swb_tree = total_sw() - swi

        'bilwat is the difference between the change of soil water content and the water entering minus the water leaving
        bilwat = swb_tree - intercepted_water
        ' Stop breaks execution when the closure error exceeds 1 mm. Negative errors are not
        ' checked.
        If bilwat > 1.0 Then Stop

    End Sub
    Sub growth_grass()

        'This function simulates the grass growth and development
        'sum_tt_grass, root_depth_grass, and biomass_grass are calculated

        'lai_grass_green     (live grass lai)
        'lai_grass_senesc    (sbnescent grass lai)
        'DECISION TREE TO CALCULATE GROWTH  FOR NON HERBICIDE CASE
        '   initial stage

        Dim tmed, tt_grass, f_senes, dla, lai_dif, grass_proy As Single

        'Calculate average temperature
        tmed = 0.5 * (tmax + tmin)

        'thermal time calculation tt_grass

        tt_grass = Math.Max(0.0F, tmed - tbase_grass)

        'Accumulate thermal degrees since sowing date

        sum_tt_grass = sum_tt_grass + tt_grass

        'increase grass root depth using similar zgrfac tree value

        If sum_tt_grass < tt_grass_growth_end Then root_depth_grass = root_depth_grass + tt_grass * zgrfac
        ' Roots grow only before tt_grass_growth_end and never deeper than root_depth_grass_max.
        root_depth_grass = min(root_depth_grass, root_depth_grass_max)

        If sum_tt_grass < tt_grass_effective_emergence Then  'resembra anual
            lai_grass = 0.0
            lai_grass_senesc = 0.0
            lai_grass_green = 0.0
        Else
            If sum_tt_grass < tt_grass_growth_end Then 'growing season
                f_senes = 0.0

                ' The daily LAI gain is the Gompertz curve at today's cumulative thermal time
                ' minus its value one day earlier. It is then scaled by water stress swf2 and by
                ' factor_grass.
                lai_dif = 0.02 * a1_grass * Exp((-a2_grass) * Exp(-a3_grass * (sum_tt_grass - tt_grass)))
                dla = 0.02 * a1_grass * Exp((-a2_grass) * Exp(-a3_grass * (sum_tt_grass)))
                grass_proy = dla - lai_dif
                grass_proy = grass_proy * swf2 * factor_grass

                lai_grass = lai_grass + grass_proy
                ' Capping at lai_grass keeps green LAI from going negative.
                lai_grass_senesc = Math.Min(lai_grass_senesc + f_senes, lai_grass)
                lai_grass_green = lai_grass - lai_grass_senesc
            Else
                If sum_tt_grass < tt_grass_senes_start Then
                    dla = 0.0
                    f_senes = 0.0
                    lai_grass = lai_grass + dla
                    lai_grass_senesc = Math.Min(lai_grass_senesc + f_senes, lai_grass)
                    lai_grass_green = lai_grass - lai_grass_senesc
                Else
                    If sum_tt_grass < tt_grass_senes_end Then
                        dla = 0.0
                        ' Senescence is linear over the window: each day loses lai_grass ×
                        ' tt_grass / (senes_end - senes_start). Equal start and end values divide
                        ' by zero.
                        f_senes = lai_grass * tt_grass / (tt_grass_senes_end - tt_grass_senes_start)
                        lai_grass = lai_grass + dla

                        lai_grass_senesc = Math.Min(lai_grass_senesc + f_senes, lai_grass)
                        lai_grass_green = lai_grass - lai_grass_senesc
                    Else
                        dla = 0.0
                        f_senes = 0.0
                        lai_grass = lai_grass + dla
                        lai_grass_senesc = Math.Min(lai_grass_senesc + f_senes, lai_grass)
                        lai_grass_green = lai_grass - lai_grass_senesc
                    End If
                End If
            End If
        End If 'senescence

        'Herbicide
        If herbicide_kill Then
            lai_grass_green = Math.Max(lai_grass_green - sen_herbicide_per_tt * tt_grass, 0.0F)
            lai_grass_senesc = lai_grass_senesc + sen_herbicide_per_tt * tt_grass
        End If

        'Calculate net photosynthesis (g/d)

        Dim s_crop
        Dim fr_crop, deltaf_biom As Single
        ' Radiation intercepted by green grass, with an extinction coefficient of 0.6 and the qd
        ' share removed.
        fr_crop = 0.45 * solrad * (1 - qd) * (1.0 - Exp(-0.6 * lai_grass_green))
        ' CO2 response: Ca 400 gives s_crop of about 1.55.
        s_crop = -1.2345 + 3.2794 * (1.0 - Exp(-0.0047 * Ca))
        deltaf_biom = s_crop * fr_crop * swf1
        biomass_grass = biomass_grass + deltaf_biom
        net_phot_grass = deltaf_biom * 1.32
    End Sub

    Sub start_grass()

        'simulates the grass growth and development

        'the variables below are going to be calculated
        'sum_tt_grass, root_depth_grass, and biomass_grass

        'lai_grass_green     (live grass lai)
        'lai_grass_senesc    (sbnescent grass lai)

        sum_tt_grass = 0.0
        root_depth_grass = 0.0

        lai_grass_green = 0.0
        lai_grass = 0.0
        sum_ep_grass = 0.0
        biomass_grass = 0.0
        biomass_grass_dead = 0.0
        root_grass_dead = 0.0
        grass_exist = True
        ' A sowing ends an earlier herbicide's kill.
        herbicide_kill = False
        factor_grass = grass_data("factor_grass")

    End Sub

    Sub grass_initial()
        'calculates initial condtions for new simulations

        'the variables below are to be calculated
        'sum_tt_grass, root_depth_grass, and biomass_grass

        'lai_grass_green     (live grass lai)
        'lai_grass_senesc    (sbnescent grass lai)

        root_depth_grass = root_depth_grass_max

        biomass_grass = initial_grass_biomass
        ' Converts initial biomass to thermal time. E.g. a biomass of 100 gives about 1031
        ' degree-days.
        sum_tt_grass = (150.53 + 178.41 * (initial_grass_biomass) ^ 0.3466)
        ' Initial LAI is the growth curve at that thermal time, with no water-stress scaling.
        lai_grass = 0.02 * a1_grass * Exp((-a2_grass) * Exp(-a3_grass * (sum_tt_grass)))
        'LAI GRASS SENESCENTE SE INICIALIZA a partir de sum_tt_grass
        If sum_tt_grass < tt_grass_senes_start Then
            lai_grass_senesc = 0.0
            lai_grass_green = lai_grass
        Else
            If sum_tt_grass < tt_grass_senes_end Then
                lai_grass_senesc = lai_grass * (sum_tt_grass - tt_grass_senes_start) / (tt_grass_senes_end - tt_grass_senes_start)
                lai_grass_green = lai_grass - lai_grass_senesc
            Else
                lai_grass_senesc = lai_grass
                lai_grass_green = 0.0
            End If
        End If

    End Sub


    '############################
    'Called from water_balance
    Sub water_balance_grass()

        Dim swf0, prof_g_ms, prof_g_mm, asw_s, asw_g, prof_g_ma As Single
        Dim evapmax_grass As Single
        Dim k As Integer


        asw_g = 0.0
        asw_s = 0.0
        prof_g_ma = 0.0
        For k = 1 To n_layer
            prof_g_ma = prof_g_ma + dlayr(k)
            asw_g = asw_g + (swc(k, 3) - ll(k)) * dlayr(k) * 10.0
            asw_s = asw_s + (dul(k) - ll(k)) * dlayr(k) * 10.0
            ' The layer that holds the root front is counted in full.
            If prof_g_ma >= root_depth_grass Then Exit For
        Next k

        prof_g_ms = prof_g_ma
        prof_g_mm = min(k, n_layer)

        swf0 = asw_g / asw_s
        ' Below 0.3 relative available water, swf1 falls linearly. E.g. 0.15 gives 0.5.
        If swf0 >= 0.3 Then swf1 = 1.0 Else swf1 = swf0 / 0.3
        swf1 = Max(swf1, 0.0)

        'holzman soil water functions
        evapmax_grass = 1.2 * et0pm * (1 - qd)
        If evapmax_grass > 0.0 Then
            ' E.g. relative water 0.5 with evapmax_grass 4 mm gives 1.25, which is capped at 1.
            swf2 = asw_g / asw_s / (0.1 * evapmax_grass)
            swf2 = Max(swf2, 0.0)
            swf2 = Min(swf2, 1.0)
        Else
            swf2 = 1.0
        End If
        '
        'grassext total; Riou (1978); Kemanian (2004)
        ep_grass = evapmax_grass * (1.0 - Exp(-0.6 * lai_grass_green))
        ep_grass = ep_grass * swf1

        'remove ep_grass from each soil layer of the grass root zone
        For k = 1 To CInt(prof_g_mm)
            ' dlayr(k) cancels out, so every layer loses the same volumetric amount, ep_grass /
            ' (prof_g_ms × 1000). E.g. 3 mm over a 0.3 m root zone lowers each layer by 0.01
            ' m3/m3.
            swc(k, 3) = swc(k, 3) - dlayr(k) / prof_g_ms * ep_grass / (dlayr(k) * 1000)
        Next k
        sum_ep_grass = sum_ep_grass + ep_grass

    End Sub

    Sub es_actual(ByVal lll As Integer)
        Dim u, r1, r3, r5, r8, r10 As Single
        Dim stage_dul, stage_sw, delta_sw_d, adv1, et0_res, es_potential, es_zone As Single


        r10 = dlayr(1) * 1000.0
        u = (dul(1) - u_e / r10)
        r1 = alfae / r10
        r8 = dlayr(1)
        r3 = r8 * 1000.0
        stage_dul = dlayr(1) * dul(1) / r8
        stage_dul = stage_dul - u_e / r3
        stage_sw = dlayr(1) * swc(1, lll) / r8

        r5 = (stage_dul - stage_sw) ^ 2 / (r1 * r1)
        delta_sw_d = (stage_dul - stage_sw) / r1


        ' Equals alfae at zero deficit and shrinks as the deficit grows. E.g. a deficit ratio of 1
        ' gives about 0.41 × alfae.
        adv1 = alfae * (Sqrt(1 + delta_sw_d ^ 2) - delta_sw_d)
        es_potential = es_pot(lll)
        et0_res = (stage_sw - ll(1) / 3) * r8 * 1000
        et0_res = Max(et0_res, 0.0)

        ' Below u, evaporation is limited by the stage 2 term and by the water held above ll/3 in
        ' the top layer. It never exceeds the potential.
        If stage_sw < u Then
            es_zone = Min(et0_res, adv1)
        Else
            es_zone = es_potential
        End If
        es_zone = Min(es_zone, es_potential)
        es_act(lll) = es_zone

    End Sub

    Sub dissw()
        Dim dsum2, evap_zone As Single
        Dim vacio(3) As Single
        Dim i, k As Integer

        '
        '
        'this subroutine distributes "actual soil evaporation"
        'to the various soil layers depending on soil water content

        For i = 1 To n_zones
            dsum2 = 0
            For k = 1 To 1
                vacio(k) = (swc(k, i) - ll(k) / 3) * dlayr(k) * 1000
                dsum2 = dsum2 + vacio(k)
            Next k
            ' Evaporation takes no water below ll/3 of the top layer.
            evap_zone = Min(es_act(i), dsum2)
            If evap_zone > 0.0 Then
                For k = 1 To 2
                    swc(k, i) = swc(k, i) - evap_zone * vacio(k) / dsum2 / 1000.0 / dlayr(k)
                Next k

            End If


        Next i
    End Sub

    Sub revap()

        '****  PURPOSE  ***** This subroutine calculates evaporation from the soil surface during stage 1
        '****************************************************************************************************
        '****************************************************************************************************
        Dim dsum_evap(3) As Single
        Dim ebp2a(3) As Single
        Dim ev_s2, ebp2b, ev_s1, ebp2c As Single
        Dim tairh, solradh, u2, psych, patm, gamma, gamma_star, qj, qdh, rs_dh, a_dh, conv, r1, r2 As Single
        Dim i, j As Integer
        '---- initialize soil evaporation variables for each zone
        dsum_evap(1) = 0.0  'zone 1
        dsum_evap(2) = 0.0  'zone 2
        dsum_evap(3) = 0.0  'zone 3
        '**************************************************************************************
        'loop over the periods of the day
        For i = 1 To n_period_day
            'Define weather parameters for time period "i"
            tairh = tair_h(i)
            solradh = rs_h(i)
            u2 = u2_h(i)

            vpd = es(tairh) - emedio

            psych = 2.5 - 0.002361 * tairh
            ' Pressure in kPa from altitude. E.g. 500 m gives 95.55.
            patm = 101.3 - 0.0115 * altitude
            gamma = 0.000646 * (1.0 + 0.000946 * tairh) * patm
            gamma_star = gamma * (1.0 + 0.34 * u2)
            qj = 0.8 * solradh - 65.0
            qdh = qd * qj
            rs_dh = qj - qdh
            a_dh = 0.13 + 0.16 * u2
            conv = 0.0032 * a_dh

            For j = 1 To n_zones
                'soil evaporation depends on the soil cover
                If j = 3 Then rs_dh = rs_dh * Exp(-0.4 * lai_grass)

                r1 = 3.5 * ((sat(1) / swc(1, j)) ^ 2.3) + 33.5
                r2 = 1.0 / r1
                ebp2a(j) = (delta(tairh) * rs_dh + 1200.0 * vpd * conv) / (delta(tairh) + gamma * (1 + conv / r2))
                'el gamma_star definido por raupach no es consistente con el penman-monteith original
                'asi que utilizo la estimacion de gamma que aparece en la funcion
                dsum_evap(j) = dsum_evap(j) + ebp2a(j) * delt * 3600.0 / 1000000.0

            Next j
        Next i

        '**************************************************************************************
        'calculates soil evaporation by the daily method (mm) in the zones under study
        ev_s2 = dsum_evap(2)
        ebp2b = ev_s2 / 2.45
        ev_s1 = dsum_evap(1)
        ebp2c = ev_s1 / 2.45

        ' Dividing by a latent heat of 2.45 MJ/kg turns MJ/m2 into mm. Negative values are clipped
        ' to 0.
        es_act(1) = Max(CSng(dsum_evap(1) / 2.45), 0.0)
        es_act(2) = Max(CSng(dsum_evap(2) / 2.45), 0.0)
        es_act(3) = Max(CSng(dsum_evap(3) / 2.45), 0.0)


    End Sub


    ''' <summary>
    ''' Passes the zone's inflow down the profile layer by layer. It sets idrsw, which watflo reads
    ''' afterwards.
    ''' </summary>
    Sub draine(ByVal lll As Integer)

        '*********************************************************************************************
        ' FUNCTION: Calculate water flux from one layer to the next: infiltration or drainage.
        '
        ' CALLED BY:    water_balance
        '
        ' CALLS:        total_sw
        '*********************************************************************************************
        Dim cumthe, dsum_dra(3) As Single
        Dim descar, exced, drain_bf, drain_af, drain, drain_aa As Single
        Dim drain_bd, drain_af_d As Single
        Dim j, level, saturated, k As Integer
        '   descar: water entering the top layer (mm)
        '   exced: water excess in a soil layer between field capacity and saturation
        ' flux(j, lll) flux in the upper boundary of each layer
        '   swc(j, lll): volumetric soil water content(m3 / m3) in zone lll

        idrsw(lll) = 0
        descar = flux(1, lll) * 1000

        drain_bf = total_sw()
        For j = 1 To n_layer
            cumthe = (sat(j) - swc(j, lll)) * dlayr(j)
            ' A layer already above saturation adds its surplus to the incoming flux and is reset
            ' to sat.
            If cumthe < 0.0 Then
                flux(j, lll) = flux(j, lll) - cumthe
                swc(j, lll) = sat(j)
                cumthe = 0.0
                saturated = 1
            End If
            'Water enters a layer and does not fill it to saturation
            If flux(j, lll) = 0.0 Or flux(j, lll) <= cumthe Then
                swc(j, lll) = swc(j, lll) + flux(j, lll) / dlayr(j)

                If swc(j, lll) < dul(j) + 0.003 Then
                    flux(j, lll) = 0.0
                Else
                    ' Above dul plus a 0.003 tolerance, a fraction swcon of the water above dul
                    ' leaves the layer. E.g. dul 0.30, swc 0.36, swcon 0.5 and dlayr 0.2 drain 6
                    ' mm and leave swc at 0.33.
                    exced = (swc(j, lll) - dul(j)) * swcon * dlayr(j)
                    swc(j, lll) = swc(j, lll) - exced / dlayr(j)
                    flux(j, lll) = exced
                    idrsw(lll) = 1
                End If

            Else
                'drainage.
                exced = swcon * (sat(j) - dul(j)) * dlayr(j)
                swc(j, lll) = sat(j) - exced / dlayr(j)
                flux(j, lll) = flux(j, lll) - cumthe + exced
                idrsw(lll) = 1
            End If
            If j < n_layer Then
                ' Water leaving layer j becomes the inflow of layer j+1. The bottom layer's
                ' outflow is drainage.
                flux(j + 1, lll) = flux(j, lll)
            End If

        Next j
        drain_af = total_sw()

        'flux in the bottom layer
        rate_drainage(lll) = flux(n_layer, lll) * 1000

        'flux in the bottom layer times the area fraction of the zone
        drain = flux(n_layer, lll) * frac_area(lll)

        '****************************************************************
        '   drainage from the bottom fills the layers from the bottom up,
        '   first in the own zone and then in the other zones
        '****************************************************************
        If i_option_drainage = 0 And drain > 0.0 Then
            For j = n_layer To 1 Step -1
                ' drain_aa= max layer excess
                drain_aa = (sat(j) - swc(j, lll)) * dlayr(j) * frac_area(lll)

                If drain < drain_aa Then
                    'we update swc to less than sat
                    swc(j, lll) = swc(j, lll) + drain / (dlayr(j) * frac_area(lll))
                    drain = 0.0
                Else
                    'drainage fills the layer: soil water content in that layer is set to sat
                    swc(j, lll) = sat(j)
                    drain = drain - drain_aa

                    For k = 1 To 3
                        If k <> lll Then
                            dsum_dra(k) = (sat(j) - swc(j, k)) * dlayr(j) * frac_area(k)
                            If drain < dsum_dra(k) Then
                                swc(j, k) = swc(j, k) + drain / (dlayr(j) * frac_area(k))
                                drain = 0.0
                            Else
                                'the layer is filled with the drainage
                                swc(j, k) = sat(j)
                                drain = drain - dsum_dra(k)
                            End If
                        End If
                    Next k
                End If
            Next j
            rate_drainage(lll) = drain * 1000 / frac_area(lll)
            drain = 0.0
            If swc(1, lll) > sat(1) Then swc(1, lll) = sat(1)
        End If

        ' Flux is cleared so the next call starts only from the inflow set in water_balance.
        For level = 1 To n_layer
            flux(level, lll) = 0.0
        Next level
        drain_bd = 0.0
        drain_af_d = total_sw()
    End Sub

    ''' <summary>
    ''' Moves water between adjacent layers in each zone, driven by the difference in their relative
    ''' water content.
    ''' </summary>
    Sub watflo()

        Dim flux_layer(30), sww(30), dpl(30) As Single
        Dim soilh_1, soilh_01, soilh_02, q1, q1a, total_water_flux As Single
        Dim j, k, m, lll As Integer
        '----- flow of water between soil layers
        '      the flux between two layers is driven by the gradient of their relative water content

        '----- loop over zones
        For lll = 1 To n_zones

            For j = 1 To n_layer
                flux_layer(j) = 0.0
                sww(j) = swc(j, lll)
                dpl(j) = dlayr(j) * 100
            Next j

            ' A top layer of 0.05 m or less takes no part in the exchange.
            If dlayr(1) <= 0.05 Then
                m = 2 'For first layers < 50 mm
            Else
                m = 1
            End If

            soilh_1 = dul(1) - swc(1, lll)


            For j = m To n_layer - 1
                k = j + 1
                'relative water content of the two layers
                soilh_01 = (swc(j, lll) - ll(j)) / (dul(j) - ll(j))
                soilh_02 = (swc(k, lll) - ll(k)) / (dul(k) - ll(k))

                ' Conductance rises with the mean relative water content. E.g. both layers at 0.5
                ' give 0.16 × 1.0² = 0.16.
                q1 = 0.16 * ((soilh_01 + soilh_02) / 2.0 + 0.5) ^ 2.0
                ' Gradient per cm of mean distance between the layers. A positive flux moves water
                ' up from layer k into layer j.
                q1a = (soilh_02 - soilh_01) / ((dpl(j) + dpl(k)) * 0.5)
                flux_layer(j) = q1 * q1a

                total_water_flux = flux_layer(j) / dpl(j)

                ' Each transfer is capped so the receiving layer stays at or below sat on days
                ' with drainage in this zone, and at or below dul otherwise.
                If flux_layer(j) > 0.0 Then

                    'idrsw is sw dynamics in zone lll
                    If idrsw(lll) = 1 Then
                        If sww(j) + total_water_flux > sat(j) Then flux_layer(j) = (sat(j) - sww(j)) * dpl(j)
                    Else
                        If sww(j) + total_water_flux > dul(j) Then flux_layer(j) = (dul(j) - sww(j)) * dpl(j)
                    End If
                Else
                    If idrsw(lll) = 1 Then
                        If sww(k) - total_water_flux > sat(k) Then flux_layer(j) = (sww(k) - sat(k)) * dpl(k)
                    Else
                        If sww(k) - total_water_flux > dul(k) Then flux_layer(j) = (sww(k) - dul(k)) * dpl(k)
                    End If
                End If
                sww(j) = sww(j) + flux_layer(j) / dpl(j)
                sww(k) = sww(k) - flux_layer(j) / dpl(k)
            Next j

            For j = 1 To n_layer
                swc(j, lll) = sww(j)
            Next j

        Next lll

    End Sub

    Sub swcor(ByVal frac_area_wet As Single, ByRef frac_area_wet_before As Single)
        Dim ratio_area As Single
        Dim j As Integer

        ratio_area = frac_area_wet_before / frac_area_wet

        'change swc(j, 2) only, not base zone swc(j, 1).
        For j = 1 To n_layer
            ' Keeps the zone 1 level as a base and rescales only the wet zone's excess by the
            ' ratio of old to new area, so the extra water volume is kept. E.g. a fraction change
            ' from 0.2 to 0.4 with base 0.20 and wet 0.30 gives 0.25, and 0.1 × 0.2 equals 0.05 ×
            ' 0.4.
            swc(j, 2) = swc(j, 1) + (swc(j, 2) - swc(j, 1)) * ratio_area
        Next j
    End Sub

    Sub e_soil_potential()

        Dim rad_ratio, coef_topt, alt_p, g_soil As Single
        Dim etpm_tec, total_ae, et0_calor_mean, rad_long, net_rad_mm, r_soil, delta_r_soil As Single
        Dim es_sat, delta_es_sat, p_air, gamma_psy, der_apor, seft As Single
        Dim solid_crop, solid_crop2, solid_total, x_es_pot_1 As Single

        rad_ratio = solrad / rext
        ' Maps rad_ratio from the range 0.25–0.75 onto 0–1. E.g. 0.5 gives 0.5.
        coef_topt = (rad_ratio - 0.25) / 0.5
        coef_topt = Max(coef_topt, 0.0)
        coef_topt = Min(coef_topt, 1.0)

        alt_p = h_plants / 2.0

        g_soil = 1.18 - 0.44 * alt_p
        g_soil = Min(g_soil, 1.0)
        g_soil = 0.84 - 0.24 * alt_p
        g_soil = 0.88 - 0.29 * alt_p

        'PENMAN--main estructure of soil evaporation

        etpm_tec = et0pm
        total_ae = etpm_tec * (1 - qd)

        es_pot(1) = etpm_tec * (1.0 - qd)

        et0_calor_mean = 0.5 * (tmax + tmin)
        ' Net longwave radiation, using 4.9E-09 as the Stefan-Boltzmann constant in MJ/m2/K4/day
        ' and scaled for cloudiness through coef_topt.
        rad_long = (0.9 * coef_topt + 0.1) * (0.34 - 0.14 * emedio ^ 0.5) * (et0_calor_mean + 273.15) ^ 4 * 4.9E-09
        net_rad_mm = (0.8 * solrad - rad_long) / 2.45


        r_soil = net_rad_mm * (1.0 - qd)
        delta_r_soil = net_rad_mm * g_soil

        es_sat = es(et0_calor_mean)
        delta_es_sat = delta(et0_calor_mean)
        p_air = 101.3 - (0.0115 * altitude)

        gamma_psy = 0.000646 * (1.0 + 0.000946 * et0_calor_mean) * p_air

        der_apor = etpm_tec - delta_es_sat / (delta_es_sat + gamma_psy) * net_rad_mm

        ' Partial wetting raises the wet zone's potential. E.g. a wet fraction of 0.25 gives 1.1 +
        ' 0.14 × ln 4, about 1.29.
        If frac_area_wet > 0.0 And riego > 0.0 Then seft = 1.1 + 0.14 * Log(1 / frac_area_wet) Else seft = 1.0
        es_pot(2) = (der_apor + delta_es_sat / (delta_es_sat + gamma_psy) * delta_r_soil) * seft
        es_pot(2) = Max(es_pot(2), 0.0)

        solid_crop = (1.0 - x_es_pot_1 * frac_area_grass) / (1.0 - frac_area_grass)
        solid_crop2 = Exp(-0.5 * lai_grass_green)
        solid_total = (1.0 - frac_area_grass) * solid_crop + frac_area_grass * solid_crop2

        'evaporation under the grass cover
        If code_grass(doy) = 1 Then
            ' On grass days, grass cover reduces potential soil evaporation by exp(-0.4 × green
            ' LAI).
            es_pot(3) = es_pot(1) * Exp(-0.4 * lai_grass_green)
        Else
            es_pot(3) = es_pot(1)
        End If
    End Sub

End Module
