Partial Module Module1

    Public Sub read_parameters_decomposition()
        Dim dataread = IO.File.ReadAllLines("common_parameters\" & name_species & "\input_parameters_decomposition.txt")
        For Each line As String In dataread
            ' Each line needs a comma between name and value. A line without one makes Words(1)
            ' out of range. Val returns 0 for text that does not start with a number.
            Dim Words As String() = line.Split(New Char() {","c})
            Dim field As String
            Dim value As String
            field = Trim(Words(0))
            value = Trim(Words(1))
            parameters_decomposition_data.Add(field, value)
        Next

        fraction_lignin_root = Val(parameters_decomposition_data.Item("fraction_lignin_root"))
        fraction_lignin_leaf = Val(parameters_decomposition_data.Item("fraction_lignin_leaf"))

        q10_dec = Val(parameters_decomposition_data.Item("q10_dec"))
        t_ref_dec = Val(parameters_decomposition_data.Item("t_ref_dec"))

        bdf_decomp = Val(parameters_decomposition_data.Item("bdf_decomp"))
        sw_crit_decomp = Val(parameters_decomposition_data.Item("sw_crit_decomp"))
        f_decomp_sw_min = Val(parameters_decomposition_data.Item("f_decomp_sw_min"))
        f_decomp_sw_max = Val(parameters_decomposition_data.Item("f_decomp_sw_max"))

        coef_decomp_labile_max = Val(parameters_decomposition_data.Item("coef_decomp_labile_max"))
        coef_decomp_resistant_max = Val(parameters_decomposition_data.Item("coef_decomp_resistant_max"))
        coef_decomp_stable_max = Val(parameters_decomposition_data.Item("coef_decomp_stable_max"))

    End Sub

    Public Sub rate_decomposition()
        Dim f_bdf(30, 3) As Single
        Dim bdf(30, 3) As Single
        Dim f_sw_decomp(30, 3) As Single
        Dim f_ph_decomp(30) As Single
        Dim f_clay_decomp(30) As Single 'Fraction for clay correction
        Dim ratio_r_lig_ll As Single = 0.073
        Dim biomass_root_dead_rate(20) As Single
        Dim biomass_grass_dead_rate As Single
        Dim t_soil As Single
        Dim sum_width As Single
        Dim temp_factor As Single
        Dim temp_decomp As Single
        Dim decomp_labile As Single
        Dim decomp_resistant As Single
        Dim decomp_stable As Single
        Dim neta As Single
        Dim amax As Single
        Dim zone As Integer

        If (i_option_grass > 0 And root_grass_dead > 0) Then
            ' Stops at the first layer whose cumulative thickness reaches root_depth_grass, so
            ' sum_width can exceed that depth.
            For zone = 1 To n_layer
                sum_width += dlayr(zone) : If (sum_width >= root_depth_grass) Then Exit For
            Next : Dim max_layer = zone
            ' amax is the surface value of a triangular profile that falls to zero at sum_width,
            ' with area 0.5 * amax * sum_width = root_grass_dead.
            amax = root_grass_dead * 2 / sum_width
            ' neta is the profile at the middle of each layer: half the layer above and half this
            ' one further down (dlayr(0) is 0).
            neta = amax : For zone = 1 To max_layer
                neta -= (dlayr(zone - 1) + dlayr(zone)) / 2 * amax / sum_width
                biomass_root_dead_rate(zone) = dlayr(zone) * neta / (0.5 * amax * sum_width) * root_grass_dead
            Next zone
        End If

        ' Leaf fall, frost leaf fall and pruning residues enter only the top layer, in every soil
        ' component. pruning_residues is cleared so that it is added once.
        temp_decomp = leaf_fall + pruning_residues + leaf_fall_frost : pruning_residues = 0
        For soil_component = 1 To n_zones
            ' Dead grass biomass is added only in soil component 3, the grass area weighted by
            ' frac_area_grass in total_sw.
            If (soil_component = 3) Then biomass_grass_dead_rate = biomass_grass_dead Else biomass_grass_dead_rate = 0

            For zone = 1 To n_layer
                If (zone = 1) Then
                    c_pool_resistant(zone, soil_component) = temp_decomp * (1 - fraction_lignin_leaf) * 0.45 + turnover_fr(zone, soil_component) * (1 - fraction_lignin_root) * 0.45 + c_pool_resistant(zone, soil_component)
                    c_pool_labile(zone, soil_component) = temp_decomp * fraction_lignin_leaf * 0.45 + turnover_fr(zone, soil_component) * fraction_lignin_root * 0.45 + c_pool_labile(zone, soil_component)
                    c_pool_labile(zone, soil_component) = c_pool_labile(zone, soil_component) + biomass_grass_dead_rate * ratio_r_lig_ll * 0.45 + biomass_root_dead_rate(zone) * fraction_lignin_root * 0.45
                    c_pool_resistant(zone, soil_component) = c_pool_resistant(zone, soil_component) + biomass_grass_dead_rate * (1 - ratio_r_lig_ll) * 0.45 + biomass_root_dead_rate(zone) * (1 - fraction_lignin_root) * 0.45
                Else
                    c_pool_resistant(zone, soil_component) = turnover_fr(zone, soil_component) * (1 - fraction_lignin_root) * 0.45 + c_pool_resistant(zone, soil_component) + biomass_root_dead_rate(zone) * (1 - fraction_lignin_root) * 0.45
                    c_pool_labile(zone, soil_component) = turnover_fr(zone, soil_component) * fraction_lignin_root * 0.45 + c_pool_labile(zone, soil_component) + biomass_root_dead_rate(zone) * fraction_lignin_root * 0.45
                End If
            Next zone
        Next soil_component
        ' Dead grass and roots from mowing or herbicide enter the pools once.
        biomass_grass_dead = 0 : root_grass_dead = 0

        t_soil = 0.5 * (tmax + tmin)
        ' Q10 response. With q10_dec 2 and t_ref_dec 20, a mean soil temperature of 30 gives 2,
        ' and 10 gives 0.5.
        temp_factor = q10_dec ^ ((t_soil - t_ref_dec) / 10)
        For soil_component = 1 To n_zones
            For zone = 1 To n_layer
                ' Water factor is the sine of the relative water content between ll and dul.
                ' Halfway gives bdf_decomp * sin(0.5), about 0.48 * bdf_decomp. Below ll the sine
                ' is negative, and the next line clips it to 0.
                bdf(zone, soil_component) = bdf_decomp * Math.Sin((swc(zone, soil_component) - ll(zone)) / (dul(zone) - ll(zone)))
                bdf(zone, soil_component) = max(bdf(zone, soil_component), 0)

                ' f_bdf is 0 up to sw_crit_decomp and rises linearly to 1 at saturation, so the (1
                ' - f_bdf) term below slows decomposition in wet soil. With sat 0.45,
                ' sw_crit_decomp 0.35 and swc 0.40, f_bdf is 1 - 0.05/0.10 = 0.5.
                If (swc(zone, soil_component) <= sw_crit_decomp) Then f_bdf(zone, soil_component) = 0 Else f_bdf(zone, soil_component) = 1 - (sat(zone) - swc(zone, soil_component)) / (sat(zone) - sw_crit_decomp)
                f_sw_decomp(zone, soil_component) = f_decomp_sw_min + (1 - f_bdf(zone, soil_component)) * bdf(zone, soil_component) * (f_decomp_sw_max - f_decomp_sw_min)
                ' Logistic pH factor, 0.5 at pH 5. At pH 6 it is 1/(1+e^-2.5), about 0.92.
                f_ph_decomp(zone) = 1 / (1 + Math.Exp(-2.5 * (ph(zone) - 5)))

                f_clay_decomp(zone) = 1 - 0.26 * clay(zone)

            Next
        Next soil_component

        resp_h = 0
        c_pool_stable_total = 0 : c_pool_resistant_total = 0 : c_pool_labile_total = 0
        For zone = 1 To n_layer
            For soil_component = 1 To n_zones
                ' All three rates use pool sizes from before this cell's subtractions. Each cell
                ' is updated on its own, so the order of the loops does not matter.
                decomp_labile = coef_decomp_labile_max * temp_factor * f_clay_decomp(zone) * f_ph_decomp(zone) * f_sw_decomp(zone, soil_component) * c_pool_labile(zone, soil_component)
                decomp_resistant = coef_decomp_resistant_max * temp_factor * f_clay_decomp(zone) * f_ph_decomp(zone) * f_sw_decomp(zone, soil_component) * c_pool_resistant(zone, soil_component)
                decomp_stable = coef_decomp_stable_max * temp_factor * f_clay_decomp(zone) * f_ph_decomp(zone) * f_sw_decomp(zone, soil_component) * c_pool_stable(zone, soil_component)

                ' Of the resistant carbon decomposed, 0.625 is respired here and the other 0.375
                ' moves into the stable pool, so resistant decomposition loses no carbon. Labile
                ' and stable decomposition is fully respired. Each cell is weighted by frac_area
                ' of its soil component.
                resp_h += (decomp_labile + decomp_stable + 0.625 * decomp_resistant) * frac_area(soil_component)

                c_pool_labile(zone, soil_component) -= decomp_labile
                c_pool_resistant(zone, soil_component) -= decomp_resistant
                c_pool_stable(zone, soil_component) = c_pool_stable(zone, soil_component) - decomp_stable + 0.375 * decomp_resistant
                c_pool_stable_total += c_pool_stable(zone, soil_component)
                c_pool_resistant_total += c_pool_resistant(zone, soil_component)
                c_pool_labile_total += c_pool_labile(zone, soil_component)
            Next
        Next

    End Sub


    Public Sub accounting()
        sum_input_glucose += gross_phot
        'this is not completely correct because the resp rates are not applied to the initial condition
        sum_output_glucose += (leaf_fall / 0.6 * 30 / 44 + senescence_fr_total / 0.6 * 30 / 44 + resp_g + resp_m)
        'the balance will "close" if the trees are not removed from the orchard

        sum_glucose_use += (gwleaf + gwstem + gwbranch + gwfruit + gwcroots + gwroots - leaf_fall - senescence_fr_total) / 0.6 * 30 / 44 + delta_c_reserve_gluc
        Dim wwood_total As Single = wwood + wcroots
        'this calculation does not take into account the pools that do not produce gwsomething
        biomass = wleaf + wcroots + wfrootst + wstem + wbranch + wfruit + c_reserve_gluc
        ' 12/30 converts glucose mass to carbon mass (72 g C in 180 g glucose).
        c_tree_biomass = (wleaf / ratio_dm_gl_leaf + (wcroots + wbranch) / ratio_dm_gl_branch + wfrootst / ratio_dm_gl_fine_root + wstem / ratio_dm_gl_stem + c_reserve_gluc) * 12 / 30
        'hay aqui algo que supone una biomasa final de 12 t/ha (.18)
        'units of resp_g_above and resp_g_below =t/ha (gluc). The same for resp_h comming from decomp
        co2_flux_chamber = (gross_phot * 44 / 30 - resp_g_above * 44 / 30 - resp_m_above * 44 / 30)
        ' 44/12 converts carbon to CO2, because resp_h comes from carbon pools. 44/30 converts
        ' glucose to CO2.
        co2_flux_soil = (-resp_g_below * 44 / 30 - resp_m_below * 44 / 30 - resp_h * 44 / 12)
        ' Grass net photosynthesis is weighted by its ground share.
        co2_flux_eddy = gross_phot * 44 / 30 - resp_g * 44 / 30 - resp_m * 44 / 30 - resp_h * 44 / 12 + net_phot_grass * 44 / 30 * frac_area_grass
    End Sub

    Public Sub accounting_water()
        'does not close with drainage with trees not removed from the orchard???
        Dim total_input As Single = sum_rain + sum_irrigation
        Dim total_output As Single = sum_et + sum_runoff + sum_drainage
        total_sw_end = total_sw()

        Dim delta_storage As Single = total_sw_start - total_sw_end
        Dim delta_cap As Single
        delta_cap = total_input - total_output
    End Sub

    Public Function total_sw() As Single
        total_sw = 0
        For zone = 1 To n_layer
            ' Layer water is weighted by the area share of each soil component. swc 0.3 and dlayr
            ' 0.2 add 60 for that layer.
            total_sw += ((1 - frac_area_wet - frac_area_grass) * swc(zone, 1) + frac_area_wet * swc(zone, 2) + frac_area_grass * swc(zone, 3)) * dlayr(zone) * 1000
        Next
    End Function

    Public Sub refill_soil_water()
        Dim sum_water As Single = 0
        For zone = 1 To n_layer
            ' Layers above dul offset deficits in other layers before the test.
            sum_water += (dul(zone) - swc(zone, 2)) * 1000 * dlayr(zone)
        Next
        If (sum_water > 0) Then
            ' Only the wetted area receives the water. A deficit of 20 with frac_area_wet 0.3
            ' gives 6.
            riego = sum_water * frac_area_wet
        Else
            riego = 0
        End If
    End Sub

    Public Sub harvest()
        Dim record As Hashtable = New Hashtable()
        ' A partial harvest leaves the rest on the tree. Only pc_harvest 100 resets phenology and
        ' the season's dry matter.
        yield = wfruit * pc_harvest / 100 : wfruit *= 1 - pc_harvest / 100
        n_fruit_h = n_fruit * pc_harvest / 100 : n_fruit -= n_fruit_h
        yield_hi = seasonal_dm * hi_max
        If (pc_harvest = 100) Then
            jstage_f = 0 : jstage = 0 ' prepare the tree for a new yearly cycle
            ' Stage 7 marks harvested fruit. Dormant trees (stage 0) stay at 0.
            If (f_stage <> 0) Then f_stage = 7
            seasonal_dm = 0
            sumdtt_fstage(5) = 0.0 'when harvest we empty this DAE to one
        End If
        yield_fresh = yield / ratio_dry_fresh
        yield_fresh_hi = yield_hi / ratio_dry_fresh
        code_post = 1 'xq las sumas de DAI no se hacen hasta la liniciacin de la iduccin. Siempre entramos fuera de inicuciin 
        record = New Hashtable()
        record.Add("yield_fresh", yield_fresh)
        record.Add("yield_dry", yield)
        record.Add("fruit_number", n_fruit_h)
        record.Add("yield_fresh_hi", yield_fresh_hi)
        record.Add("yield_dry_hi", yield_hi)
        harvest_out.Add(xdate, record)
    End Sub

    Public Sub phot_fruit()
        Dim density As Single = 1.25 'g/cm3
        Dim wmax_g As Single
        Dim avg_photo_max_fruit, wfruit_g, dtt_fruit_rel, wfruit_rel As Single
        ' n_fruit must be above zero. Otherwise the per-fruit weight is not finite.
        dtt_fruit_rel = sumdtt_stage5 / px(5)
        wfruit_g = wfruit / n_fruit
        If (dtt_fruit_rel <= 0.37) Then
            wmax_g = 700000
        ElseIf (dtt_fruit_rel < 0.55) Then
            ' Linear between 0.37 and 0.55. A value of 0.46 gives 700000 + 0.09 * 186000 / 0.18 =
            ' 793000.
            wmax_g = 700000 + (dtt_fruit_rel - 0.37) * (886000 - 700000) / (0.55 - 0.37)
        Else
            wmax_g = 886000
        End If

        If (dtt_fruit_rel <= 0.16) Then
            avg_photo_max_fruit = 13.98
        ElseIf (dtt_fruit_rel < 0.91) Then
            ' The cubic gives about 13.6 at 0.16. The next two lines keep it within 0 to 13.98.
            avg_photo_max_fruit = -98.2225 * dtt_fruit_rel ^ 3 + 147.769 * dtt_fruit_rel ^ 2 - 78.4439 * dtt_fruit_rel + 22.8134
        Else
            avg_photo_max_fruit = 0 ' para alargar los das de cosecha
        End If
        avg_photo_max_fruit = min(13.98, avg_photo_max_fruit)
        avg_photo_max_fruit = max(0.0, avg_photo_max_fruit)

        wfruit_rel = wfruit_g / wmax_g
        ' Radius of a sphere whose volume is mass / density: r = (3V / 4π)^(1/3).
        r_fruit = (3 * wfruit_rel / 4 / pi / density) ^ (1 / 3)
        Dim sa_fruit As Single = 4 * pi * r_fruit ^ 2 * (0.35 + (1 - 0.35) * density) 'Osorio 1994
        gross_phot_fruit = avg_photo_max_fruit * sa_fruit * n_fruit * 0.00003 'turrell values in ag & forest meteorology 118(2003)85-103 2920 nmol/cm2/ at 18000 lux and20uC=0.00002868 kg/m2/s=0.028 Kg/ha/s = 99 T/ha/hour assumes 1 hour at maximum rate

        ' The rate per second is scaled to a day: hours of daylight * 3600.
        gross_phot_fruit = gross_phot_fruit * daylength(latitude_deg, doy) * 3600
    End Sub

    Public Sub pruning(ByVal pruning_percent As Single)
        Dim wstem_pruned, wbranch_active_pruned, wbranch_dead_pruned As Single
        Dim fraction_new_wbranch_active_pruned, fraction_new_wbranch_dead_pruned As Single
        Dim fraction_cut, lai_pruned As Single
        fraction_cut = pruning_percent / 100
        lai_pruned = lai * fraction_cut
        ' Leaf mass cut comes from the LAI removed, through sla.
        leaf_mass_cut = lai_pruned / sla
        wstem_pruned = wstem * fraction_cut 'wood is removed
        wbranch_active_pruned = wbranch_active * fraction_cut 'wood is removed
        wbranch_dead_pruned = wbranch_dead * fraction_cut 'wood is removed
        wstem = wstem - wstem_pruned
        wleaf = wleaf - leaf_mass_cut
        wbranch_active = wbranch_active - wbranch_active_pruned
        wbranch_dead = wbranch_dead - wbranch_dead_pruned
        wbranch = wbranch_active + wbranch_dead
        pruning_wood = wbranch_active_pruned + wbranch_dead_pruned
        pruning_out.Add(xdate, pruning_wood)
        ' Stem and leaf cuttings go to litter (see rate_decomposition) only when i_option_burn is
        ' nonzero. Branch wood is always reported as pruning_wood.
        If (i_option_burn <> 0) Then
            pruning_residues = wstem_pruned + leaf_mass_cut
        Else
            pruning_residues = 0
        End If

        fraction_new_wbranch_active_pruned = wbranch_active_pruned / wbranch
        fraction_new_wbranch_dead_pruned = wbranch_dead_pruned / wbranch

        ' Stored growth for months 1 to 4 shrinks with the cut, so later daily transfers to branch
        ' wood shrink too.
        For month As Integer = 1 To 4
            gro_stem(month) = gro_stem(month) * (1 - fraction_cut)
            gro_branch(month) = gro_branch(month) * (1 - fraction_cut)
        Next
        If (lai_pruned > 0) Then
            For day As Integer = nlss + 1 To 1 Step -1
                grolf(day) = grolf(day) * (1 - fraction_cut)
            Next
        End If

    End Sub


    Public Sub chill_hour(ByRef sum_chill_day As Single, ByRef n_hours_below As Single)

        n_hours_below = 0
        Dim temp_chill_day As Single
        Dim delta_sum_chill_day As Single
        t_thresh = 7

        ' Records per hour. With n_period_day 96 each hourly mean averages 4 records. tair_h must
        ' hold at least 24 * n_record_day values.
        Dim n_record_day As Integer = n_period_day / 24.0
        Dim count As Integer = 0
        For sub_hour = 1 To 24
            temp_chill_day = 0.0
            For irrigations = 1 To n_record_day
                count += 1
                temp_chill_day += tair_h(count) / n_record_day
            Next
            cp_incX(temp_chill_day, zinterep, zxip, delta_sum_chill_day)
            ' Hours below 7 are counted from hourly means, not single records.
            If (temp_chill_day < t_thresh) Then n_hours_below += delt
            cum_cp += delta_sum_chill_day
        Next

    End Sub

    Public Sub phenol()
        'phenology
        Dim tt_stages(9) As Single
        Dim tt_leaf_stages(7) As Single
        Dim chill_h_1 As Single
        tt_stages(1) = tt_budbreak
        tt_stages(2) = tt_flower_start
        tt_stages(3) = tt_flower_end
        tt_stages(4) = tt_fruit_start
        tt_stages(5) = tt_fruit_end
        tt_leaf_stages(1) = tt_start_leaf
        tt_leaf_stages(2) = tt_end_leaf
        tt_leaf_stages(3) = tt_leaf_aging
        leaf_fall = 0 'this has to be changed for evergreens because only a part of the canopy is shed
        'initial conditions. The delta is because it has already started
        sumdtt_fstage(f_stage) += thermal_time_day(t_base)
        ' Trees still dormant (f_stage 0) on start_spring_day go straight to stage 2 without the
        ' budbreak stage. flower_status False then makes the flowering date be stored as Nothing.
        If (doy = start_spring_day) Then
            If (f_stage = 0) Then
                f_stage = 2 'vegetative stage
                v_stage = 1
                cp_season = cum_cp
                cum_cp = 0
                flower_status = False
            End If
            fall = False
        End If

        If (fall = True) Then
            chill_hour(chill_h_1, n_hours_below)
            ' Budbreak needs chill strictly greater than cp_required. The season's chill is kept
            ' in cp_season and the accumulator restarts.
            If (cum_cp > cp_required) Then
                f_stage = 1 'budbreak iniciation
                cp_season = cum_cp
                flower_status = True 'this variable controls that the full flower date will be written after anthesis (f_stage=3)
                cum_cp = 0
                fall = False
                sumdtt_vstage(0) = 0
                If (v_stage = 3) Then v_stage = 0
            End If
        ElseIf (f_stage = 1) Then
            If (sumdtt_fstage(1) > tt_budbreak) Then
                f_stage = 2 : sumdtt_fstage(1) = 0 : sumttr = 0.0
                factor_aging = 1
                fstage(iyearsim, f_stage) = xdate 'budbreak
            End If
        ElseIf (f_stage = 2) Then
            If (sumdtt_fstage(2) > tt_flower_start) Then
                f_stage = 3 : sumdtt_fstage(2) = 0
                If (flower_status = True) Then fstage(iyearsim, f_stage) = xdate Else fstage(iyearsim, f_stage) = Nothing 'flower stated with date otherwise 1/1 is writen as a date and it should not
                n_hours_pollen = 0
            End If
        ElseIf (f_stage = 3) Then
            If (sumdtt_fstage(3) > tt_flower_end) Then
                f_stage = 4 : sumdtt_fstage(3) = 0
                fstage(iyearsim, f_stage) = xdate 'flower end
            End If
        ElseIf (f_stage = 4) Then
            If (sumdtt_fstage(4) > tt_fruit_start) Then
                f_stage = 5 : sumdtt_fstage(4) = 0
                fstage(iyearsim, f_stage) = xdate 'fruit start
            End If
        ElseIf (f_stage = 5) Then
            If (sumdtt_fstage(5) > tt_fruit_end) Then
                f_stage = 6 : sumdtt_fstage(5) = 0
                fstage(iyearsim, f_stage) = xdate ' when harvesting, it will set 6 to 7 included by the himunit=2

            End If

        End If

        'defoliation
        If (f_stage >= 1) Then
            sumdtt_vstage(v_stage) = sumdtt_vstage(v_stage) + thermal_time_day(t_base)
        End If
        If (v_stage = 0) Then
            If (sumdtt_vstage(0) > tt_start_leaf) Then v_stage = 1 : sumdtt_vstage(0) = 0 : vstage(iyearsim, v_stage) = xdate 'start_leaf (time of leaf growth)
        ElseIf (v_stage = 1) Then
            If (sumdtt_vstage(1) > tt_end_leaf) Then v_stage = 2 : sumdtt_vstage(1) = 0 : vstage(iyearsim, v_stage) = xdate 'end_leaf
        ElseIf (v_stage = 2) Then
            If (sumdtt_vstage(2) > tt_leaf_aging) Then v_stage = 3 : sumdtt_vstage(2) = 0 : vstage(iyearsim, v_stage) = xdate 'end leaf aging
        ElseIf (v_stage = 3) Then
            sum_n_hours_below += n_hours_below
            ' Leaf fall happens in v_stage 3 once the hours below t_thresh accumulate past the
            ' threshold. For olive the leaves are kept.
            If (sum_n_hours_below > sum_n_hours_below_threshold) Then
                v_stage = 0
                vstage(iyearsim, v_stage) = xdate
                If (name_species <> "olive") Then
                    leaf_fall_annual = wleaf
                    leaf_fall = wleaf
                    wleaf = 0
                Else
                    leaf_fall_annual = 0
                End If
                ' Stem mass is merged into branch, so winter pruning acts on branch wood.
                wbranch += wstem : wstem = 0 'to facilitate winter pruning
                If (f_stage <> 1) Then f_stage = 0   'the winter pruning enters with f_stage=1 and then it is changed to 2 at the end of the day. Therefore, leaf fall will occur the day of winter pruning only if the stage=1 before changing in the function alocation.  
                'exigencia de chilling a ver si contabiliza para el ao siguiente lo que cae y no se le suma a los de este ao
                sum_n_hours_below = 0
            End If
        End If
        If (v_stage <= 1) Then 'separated because when an year follows another year in the main loop one "day" is lost in this assignment without new calculation
            sumttr += thermal_time_day(t_base)
            ttr = 200 ' Para que no impacte en las predicciones de floracin. Ver tnase en bassoc en definitiva estamos igualndolo a 200 siempre de esta manera. Tenerlo en cuenta. Tempernaduras muy altas podran llegar a ser problema
            ' Transpiration flag: rstage is 1 for the first 200 degree-days after sumttr is reset
            ' at budbreak.
            If (sumttr < 200) Then rstage = 1 Else rstage = 0 'rstage to stop or not transpiration
        End If
        ' Fractional stage for reporting. Stage 3 halfway through tt_flower_end gives 3.5. It is
        ' limited to stages 1 to 5 because only those have a threshold in tt_stages.
        If (f_stage > 0 And f_stage < 6) Then xstage = f_stage + sumdtt_fstage(f_stage) / tt_stages(f_stage) 'For reporting purposes and model tests
        If (v_stage > 0) Then ystage = v_stage + sumdtt_vstage(v_stage) / tt_leaf_stages(v_stage)
        'modifys leaves that fall the day of shoot removal to next day (i.e leaves do not fall the day of winter pruning)
        If (doy = start_fall_day) Then If (v_stage = 3) Then v_stage = 2
    End Sub

    Public Sub calculate_n_fruit()
        Dim age_factor As Single
        yield = 0 : n_fruit = 0
        'The factor for a minimum age could be considered or it can be considered that all the trees give a crop
        If (age >= age_start_flowering) Then
            age_factor = 1
            ' With no previous maximum LAI, half of lai_max_prev_0 is used. Grapevine uses the
            ' current LAI instead.
            If (lai_max_prev = 0) Then
                lai_max_prev = 0.5 * lai_max_prev_0
            End If
            If (name_species <> "grapevine") Then
                n_flowers_max = lai_max_prev * ratio_flowers_lai
            Else
                n_flowers_max = lai * ratio_flowers_lai
            End If

        Else
            n_flowers_max = 0
            age_factor = 0
        End If
        chilling_factor_fruit = 1
        ' CInt rounds to nearest, with halves going to even.
        n_flowers = chilling_factor_fruit * max(n_flowers_max, 0)
        n_fruit_max = n_flowers * pollen_fraction * percent_pollination_level / 100
        ' lai_max_prev 2, ratio_flowers_lai 1000, pollen_fraction 0.5, pollination level 80 and
        ' fraction_drop 0.25 give 2000 flowers, 800 set and 600 fruits.
        n_fruit = n_fruit_max * (1 - fraction_drop)
    End Sub
    Function thermal_time_day_x(ByVal tmax As Single, ByVal tmin As Single, ByVal t_b As Single) As Single
        'use of pure tmax and tmin to calculate thermal time
        'should not be used in kiwi because coeff of 100 is excessive
        Dim tmean, sum_days As Single
        tmean = (tmax + tmin) * 0.5
        ' Daily-mean version, clipped at zero. tmax 20, tmin 0 and t_b 7 give 3.
        sum_days = tmean - t_b
        'From Park et al (2005)
        sum_days = max(0.0, sum_days)
        thermal_time_day_x = sum_days
    End Function

    Public Function thermal_time_day(ByVal t_b As Single) As Single
        Dim tnow, tnow_sum As Single
        Dim count, n_record_day As Integer
        Dim sum_days As Single
        ' Degree-hours over t_b divided by 24 give degree-days. Only hours above t_b count, so a
        ' day with mean below t_b can still add time. If all hours are at 15 with t_b 10, the
        ' result is 5.
        n_record_day = n_period_day / 24.0
        For sub_hour = 1 To 24
            tnow = 0
            For irrigations = 1 To n_record_day
                count = count + 1
                tnow += tair_h(count) / n_record_day
            Next
            tnow_sum += tnow / 24
            If (tnow > t_b) Then sum_days = sum_days + (tnow - t_b) / 24
        Next
        thermal_time_day = sum_days
    End Function


    Public Function f_temp_trap(ByVal xt1 As Single, ByVal xt2 As Single, ByVal xt3 As Single, ByVal xt4 As Single, ByVal t_input As Single) As Single
        'From Ritchie, 1991
        If (t_input <= xt1) Then
            f_temp_trap = 0.0
        ElseIf (t_input <= xt2) Then
            f_temp_trap = (t_input - xt1) / (xt2 - xt1)
        ElseIf (t_input <= xt3) Then
            f_temp_trap = 1.0
        Else
            ' Above xt4 the value is not limited and turns negative. On the rising ramp, xt1 5,
            ' xt2 15 and t_input 10 give 0.5.
            f_temp_trap = 1.0 - (t_input - xt3) / (xt4 - xt3)
        End If
    End Function


    Public Sub allocation_olive()
        Dim resp_g_reserve As Single
        Dim temp_factor_c As Single
        Dim c_supply_gluc_rem As Single
        Dim fraction_c_fruit As Single
        Dim gcroots As Single
        Dim increase_reserves, delta_reserves_pull As Single
        Dim sum_g_above_below, sum_g_above As Single
        Dim delta_stem_pruning, delta_branch_pruning, delta_croots_pruning As Single
        Dim growth_stem_day As Single
        Dim v_tree As Single
        Dim ratio_yx, r_mean, r_sphere, delta_volume_leaf, delta_lai As Single
        delta_c_reserve_gluc = 0
        resp_g_above = 0
        resp_g_below = 0
        gwroots = 0
        gwleaf = 0
        gwcroots = 0
        gwstem = 0
        gwbranch = 0
        gwfruit = 0
        fruit_gluc_demand = 0
        gcleaf = 0
        gccroots = 0
        gcstem = 0
        gcbranch = 0

        resp_g = 0
        ' The critical reserve is 10% of active branch and coarse-root wood.
        c_reserve_gluc_crit = 0.1 * (wbranch_active + wcroots_active)
        resp_g_reserve = 0 'Storage is quantified. And assumed fully respired. To change in the future

        'This is for olive. It is not easy for a reviewer to know when it is used

        'maintenance respiration should be calculated even before and changing pools in the sequence. In any case, how to deal with drawn in reserves that are lost because they are not included in this resp_g_reserve
        'check the cold phenology and autumn when leaves fall
        temp_factor_c = 0.6 * tmax + 0.4 * tmin
        'for grapevine trunks could be different from branches
        If (i_option_carbon = 1) Then senes()

        'if potted or young trees very little exra increase
        increase_reserves = 0
        ' Reserves above the critical level are released at 1/60 of the surplus per day in fruit
        ' stages 5 and 6, and 1/20 in stage 2. A reserve of 1.2 with critical 0.6 in stage 2
        ' releases 0.03.
        If (c_reserve_gluc > c_reserve_gluc_crit) Then
            If (f_stage = 5 Or f_stage = 6) Then increase_reserves = 60
            If (f_stage = 2) Then increase_reserves = 20
            If (increase_reserves > 0) Then
                delta_reserves_pull = (c_reserve_gluc - c_reserve_gluc_crit) / increase_reserves
            Else
                delta_reserves_pull = 0
            End If
        End If

        c_supply_gluc += delta_reserves_pull
        c_reserve_gluc = c_reserve_gluc - delta_reserves_pull
        ' Below the critical level, 20% of the day's supply is diverted back to reserves.
        If (c_reserve_gluc < c_reserve_gluc_crit) Then
            c_reserve_gluc = c_reserve_gluc + 0.2 * c_supply_gluc
            c_supply_gluc = 0.8 * c_supply_gluc

        End If
        c_supply_gluc_rem = c_supply_gluc
        If (c_supply_gluc = 0) Then
            'nothing to be allocated
        Else
            ' Fruit demand exists only in stages 5 and 6. It is capped both by a share of supply
            ' and by the maximum growth per fruit.
            If (f_stage <> 5 And f_stage <> 6) Then fruit_gluc_demand = 0 Else fruit_gluc_demand = min(fraction_c_fruit_max * c_supply_gluc, fruit_growth_rate_max * n_fruit / ratio_dm_gl_fruit) : fruit_gluc_demand = max(0.0, fruit_gluc_demand) : fraction_c_fruit = max(0.0, fraction_c_fruit)

            ' The zero-supply test above keeps this division defined.
            fraction_c_fruit = fruit_gluc_demand / c_supply_gluc

            c_supply_gluc_rem = c_supply_gluc * (1 - fraction_c_fruit)

            If (v_stage = 1) Then 'mandatory that leaves exist
                gcleaf = c_supply_gluc_rem * pc_g_leaf
                gcstem = c_supply_gluc_rem * pc_g_stem
                gcbranch = c_supply_gluc_rem * pc_g_branch
                gccroots = c_supply_gluc_rem * pc_g_root
                ' Water stress scales the above-ground sinks by swdf2. Equal amounts go to
                ' reserves and to fine roots.
                If (swdf2 < 1) Then
                    gcleaf *= swdf2
                    gcstem *= swdf2
                    gcbranch *= swdf2
                    c_reserve_gluc += ((gcleaf + gcstem + gcbranch) * (1 - swdf2)) / 2
                    gcroots += ((gcleaf + gcstem + gcbranch) * (1 - swdf2)) / 2
                End If
            Else
                gcleaf = 0
                gcstem = 0
                gcbranch = 0
                gccroots = 0
                'all the c of the trunk (goes to reserve) if during the winter. I think a default allocation must exist also for older trunks. 
                ' The other half reaches the reserve below, as the supply the sinks leave.
                gcroots = c_supply_gluc_rem * 0.25
                gccroots = c_supply_gluc_rem * 0.25 'To resprout of stumps or pruned in olive, for example.
            End If
            sum_g_above = gcroots + gccroots + gcleaf + gcstem + gcbranch
            c_supply_gluc = gcroots + gccroots + gcleaf + gcstem + gcbranch

            sum_g_above_below = 0
            sum_g_above_below = fruit_gluc_demand * ratio_dm_gl_fruit + gccroots * ratio_dm_gl_branch + gcbranch * ratio_dm_gl_branch 'just above te ground but consider changing this because the coarse roots have similar growth respiration to the fine roots
            sum_g_above_below = sum_g_above_below + gcleaf * ratio_dm_gl_leaf + gcstem * ratio_dm_gl_stem + gcroots * ratio_dm_gl_fine_root
            resp_g = c_supply_gluc - sum_g_above_below * 30 / 44 / 0.6

            'The allocation issue here is not well done because the new growth must not be "subjected" to the current respiration conditions. This factor could be used to correct carbon supply. In any case, there should be a memory of the assimilated carbon granted from the timing of assimilation to the timing of growth and loss of carbon in respiration
            ' semm way as supposed in CROPGRO (Boote et al 1998) or Avalos and Mencuccini 2015

            Dim ratio_f As Single = 1 - ratio_dm_gl_fruit / 0.6 * 30 / 44
            Dim ratio_s As Single = 1 - ratio_dm_gl_stem / 0.6 * 30 / 44
            Dim ratio_l As Single = 1 - ratio_dm_gl_leaf / 0.6 * 30 / 44
            Dim ratio_b As Single = 1 - ratio_dm_gl_branch / 0.6 * 30 / 44
            Dim respa_f As Single = fruit_gluc_demand * (1 - ratio_dm_gl_fruit)
            Dim respa_s As Single = gcstem * (1 - ratio_dm_gl_stem)
            Dim respa_l As Single = gcleaf * (1 - ratio_dm_gl_leaf)
            Dim respa_b As Single = gcbranch * (1 - ratio_dm_gl_branch)
            Dim respb_c As Single = gccroots * (1 - ratio_dm_gl_branch)
            Dim respb_r As Single = gcroots * (1 - ratio_dm_gl_fine_root)
            resp_g_above = respa_f + respa_s + respa_l + respa_b

            resp_g_below = respb_c + respb_r

            resp_g = resp_g_above + resp_g_below 'resp_g is above ground growth respiration but resp_g_below+resp_g_above represents the respiration of grwoth of al plant parts
            ' ratio_dm_gl_* converts glucose to dry matter. The remainder, 1 - ratio, is the
            ' growth respiration computed above.
            gwroots = gcroots * ratio_dm_gl_fine_root
            gwfruit = fruit_gluc_demand * ratio_dm_gl_fruit
            gwleaf = gcleaf * ratio_dm_gl_leaf
            gwstem = gcstem * ratio_dm_gl_stem
            gwbranch = gcbranch * ratio_dm_gl_branch
            gwcroots = gccroots * ratio_dm_gl_branch
        End If

        'growth woody parts
        Dim stem_month As Integer = 3
        Dim branch_month As Integer = 3
        Dim croots_month As Integer = 4
        wfruit += gwfruit
        wleaf = wleaf + gwleaf - rate_death_leaf
        ' Stored month-4 stem growth moves to active branch in equal daily slices over the rest of
        ' the year. At doy 300 the divisor is 67, and at doy 366 it takes everything left.
        delta_stem_pruning = gro_stem(stem_month + 1) / (366 - doy + 1) 'remove from the future stem resprout growth The reasoning is that a part of the stem goes to branch growth in the same month where the grwoth is allocated
        gro_stem(stem_month + 1) -= delta_stem_pruning
        wstem = wstem + gwstem - delta_stem_pruning - rate_death_stem
        wstem_dead = wstem_dead + rate_death_stem
        If (wstem < 0) Then Stop

        ' Branch growth is moved to dead branch wood the same way.
        delta_branch_pruning = gro_branch(branch_month + 1) / (366 - doy + 1) 'remove from the future growth, part of the growth will be directly in the pruning                        
        gro_branch(branch_month + 1) -= delta_branch_pruning
        wbranch_active = wbranch_active + gwbranch + delta_stem_pruning - delta_branch_pruning - rate_death_branch
        wbranch_dead += delta_branch_pruning + rate_death_branch
        wbranch = wbranch_active + wbranch_dead

        delta_croots_pruning = gro_croots(croots_month + 1) / (366 - doy + 1)
        gro_croots(croots_month + 1) -= delta_croots_pruning
        wcroots_active += gwcroots - delta_croots_pruning - rate_death_croots
        wcroots_dead += delta_croots_pruning + rate_death_croots
        wcroots = wcroots_active + wcroots_dead

        wwood = wwood + gwstem + gwbranch
        ' Supply not used by vegetative sinks changes the reserve pool.
        delta_c_reserve_gluc = c_supply_gluc_rem - (gcbranch + gcstem + gcleaf + gcroots + gccroots)
        c_reserve_gluc += delta_c_reserve_gluc
        ' Death rates are used once per call and then cleared.
        rate_death_leaf = 0 'in autumn there is defoliantion for rotation of leaf_aging classes
        rate_death_stem = 0
        rate_death_branch = 0
        rate_death_croots = 0

        If (i_option_rlv = 1) Then
            ' With static roots, fine roots are reset each year on day 1. rlv is root length per
            ' soil volume of the cell: mass * specific_root_length / (frac_area * dlayr).
            If (doy = 1 And i_option_dynamic = 0) Then
                wfrootst = wfrootst_init
                For zone = 1 To n_zones
                    For layer = 1 To n_layer
                        wfroots(layer, zone) = wfroots_init_cell(layer, zone)
                        wfroots(layer, zone) = max(wfroots(layer, zone), 0)
                        rlv(layer, zone) = wfroots(layer, zone) * specific_root_length / (frac_area(zone) * dlayr(layer))
                        rlv(layer, zone) = max(rlv(layer, zone), 0)
                    Next
                Next
            Else
                growth_fine_roots()
            End If

        End If

        ' The day's growth enters the youngest cohort of each age-class array.
        grolf(1) += gwleaf
        actual_leaf_growth(1) = grolf(1)
        gro_stem(1) += gwstem
        gro_branch(1) += gwbranch
        gro_branch(2) += delta_stem_pruning
        gro_croots(1) += gwcroots

        growth_stem_day = 0
        For i = 1 To nbs + 1 : growth_stem_day += gro_stem(i) : Next

        If (wleaf < 0) Then wleaf = 0
        lai = wleaf * sla
        If (lai > lai_max) Then lai_max = lai

        delta_lai = gwleaf * sla

        ' Logs to the run's log (file 98) and halts under a debugger when LAI passes 10.
        If (lai > 10) Then
            WriteLine(98, i_year + n_year_init - 1, "simulation failed due to LAI > 10")
            Stop
        End If

        'lad is an index represnting the size of the canopy

        'if the size of a tree is fixed by the grwoth+pruning, lad increases over time in the absence of leaf fall
        lad = lai / v_per_area

        ' Below a leaf density of 1.5, canopy volume does not grow. From 1.5 up, volume grows with
        ' new leaf area at the current density.
        If (lad < 1.5) Then
            delta_volume_leaf = 0
        Else
            delta_volume_leaf = delta_lai / lad
            v_per_area = lai / lad  'in every day to calculate the number of leaves
            v_tree = v_per_area * ddx * ddy
        End If
        v_per_area += delta_volume_leaf
        v_tree = v_per_area * ddx * ddy
        tree_volume = v_tree

        If (orchard_type = "spheroid") Then
            ratio_yx = ddy / ddx
            ' Spheroid: solves rx from the tree volume, with ry = ratio_yx * rx and rz tied to
            ' their geometric mean. An exponent of 0.33 stands for the cube root.
            rx = (0.75 * v_tree / (pi * ratio_yx * (1 + ratio_yx) * 0.5 * ratio_rzrx)) ^ 0.33
            ry = rx * ratio_yx
            r_mean = Math.Sqrt(rx * ry)
            rz = ratio_rzrx * r_mean
            h_plants = 2 * r_mean * ratio_rzrx + h_void
            gc_tree = pi * r_mean ^ 2 / (ddx * ddy)
            ' Ground cover cannot exceed 1.
            gc_tree = min(gc_tree, 1)
            r_sphere = (3 * v_tree / 4 / pi) ^ (1 / 3)
        Else
            ' Hedgerow: height and cover come from volume spread along ddy.
            h_plants = Math.Sqrt(v_tree * ratio_rzrx / ddy) + h_void
            gc_tree = Math.Sqrt(v_tree / ratio_rzrx / ddy) / ddx
            rx = ddx / 2 * gc_tree
            ry = ddy / 2
            rz = ratio_rzrx * rx
            r_sphere = 0.5 * v_tree ^ (1 / 3)
        End If

    End Sub

End Module
