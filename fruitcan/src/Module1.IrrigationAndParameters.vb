' Sets up and drives an orchard tree model: canopy roughness and aerodynamic resistance,
' evaporation of water held on the canopy, the daily irrigation depth, and the loading of species,
' cultivar and orchard input files into module-level variables. Each reader splits "key,value"
' lines into a dictionary, then converts the keys it needs with Val into fields read elsewhere in
' Module1. The two initial-tree readers derive crown size, lai and biomass pools from gc_tree,
' ddx, ddy and orchard_type. They rely on sla, and read_tree_initial also on lad_max, both set by
' read_parameters_tree_growth, so that reader must run first. raupach needs h_plants and lai
' already set. sched_irrig keeps its state between calls and so must be called once per simulated
' day, in order.
Partial Module Module1

    ''' <summary>
    ''' Returns roughness length z0 and zero-plane displacement zeropl, both as fractions of
    ''' h_plants, and r5m, a resistance from the neutral log-profile form ln((z−d)/z0)²/(k²u) with k
    ''' = 0.4. z_ref must exceed zeropl and z0 must be positive, or the logarithms give NaN.
    ''' </summary>
    Public Sub raupach(z_ref As Single, ByRef z0 As Single, ByRef zeropl As Single, ByRef r5m As Single)

        Dim PC_LAireb, PC_CD1, PC_usuelo, PC_cr, PC_Cw1, PC_Cw2 As Single
        Dim wind_zref As Single
        Dim vstar, Psi_m, Psi_m_dtr, uz, r5m_dtr, uh As Single
        Dim LAI_tree, LAIeff, weight, Psi_h, Psi_h_dtr As Single
        Dim pb_pc As Integer
        Dim xzl, gz As Single

        PC_LAireb = 0.37
        PC_CD1 = 0.6
        PC_Cw2 = 4 ' canopy density  0.25 - 0.38 [3 - 5]
        PC_Cw1 = 0.35
        PC_cr = 0.003
        PC_usuelo = 0.4
        wind_zref = 20 ' wind at 20 ms-1 ( 2500 hPa, velocidad no limitante)

        ' With no leaf area the fixed fractions apply: h_plants = 4 gives z0 = 0.4 and zeropl =
        ' 2.6.
        If lai = 0 Then
            z0 = 0.1 * h_plants
            zeropl = 0.65 * h_plants
        Else
            ' LAIeff is LAI_tree capped at 0.3 and is used only in the iteration below; the
            ' displacement further down uses the uncapped LAI_tree.
            LAI_tree = 0.36 * lai  ' full cover, lai = 1
            Psi_h = Math.Log(PC_Cw2) - 1 + 1 / PC_Cw2
            Psi_h_dtr = 0.3
            vstar = Math.Sqrt(PC_cr + LAI_tree * PC_Cw1)

            If LAI_tree < Psi_h_dtr Then
                LAIeff = LAI_tree
            Else
                LAIeff = Psi_h_dtr
            End If

            weight = 1000000
            pb_pc = 0
            PC_usuelo = 0.4
            ' Fixed-point iteration with damping 0.5: each pass moves PC_usuelo halfway toward uh.
            ' It stops when the two agree within 0.05 or after 100 passes. Example with LAIeff =
            ' 0.3: the first pass gives uh = exp(0.0222)/sqrt(0.108) ≈ 3.11, so PC_usuelo goes
            ' from 0.4 to about 1.76, then about 2.56 and 3.03, settling near 3.7.
            Do
                uh = Math.Exp(PC_LAireb * LAIeff * PC_usuelo / 2) / (Math.Sqrt(PC_cr + LAIeff * PC_Cw1))
                If Not (Math.Abs(uh - PC_usuelo) > 0.05 And pb_pc < 100) Then
                    Exit Do
                End If
                PC_usuelo = PC_usuelo + 0.5 * (uh - PC_usuelo)
                pb_pc = pb_pc + 1
            Loop

            ' Displacement fraction 1 − (1 − e^−√X)/√X with X = 40·LAI_tree. Example lai = 1:
            ' LAI_tree = 0.36, X = 14.4, √X ≈ 3.79, so xzl ≈ 0.74 and zeropl ≈ 0.74·h_plants.
            xzl = 1 - (1 - Math.Exp(-Math.Sqrt(wind_zref * 2.0 * LAI_tree))) / Math.Sqrt(wind_zref * 2.0 * LAI_tree)
            ' Psi_h here equals ln 4 − 0.75 ≈ 0.64, so exp(Psi_h) ≈ 1.89. With xzl ≈ 0.74 and
            ' PC_usuelo ≈ 3.7 this gives gz ≈ 0.26 · 1.89 · 0.23 ≈ 0.11.
            gz = (1.0 - xzl) * Math.Exp(Psi_h) * Math.Exp(-0.4 * PC_usuelo)
            z0 = h_plants * gz
            zeropl = h_plants * xzl
        End If

        Psi_m = Math.Log((100.0 - zeropl) / z0) ^ 2 / (0.4 ^ 2) / 10
        ' Scales a 10 m/s wind at 100 m down to z_ref with the same log profile, so uz equals 10
        ' when z_ref is 100.
        uz = 10 * Math.Log((z_ref - zeropl) / z0) / Math.Log((100.0 - zeropl) / z0)
        Psi_m_dtr = Math.Log((z_ref - zeropl) / z0) ^ 2 / (0.4 ^ 2) / uz
        r5m_dtr = Math.Log((100 - 0.67 * h_plants) / 0.13 / h_plants) ^ 2 / (0.4 ^ 2) / 10
        uh = 10 * Math.Log(123.05128205128204) / Math.Log(6405.102564102564)
        ' The resistance at z_ref is turned into r5m by dividing 1000 by it and by uh. uh is the
        ' fixed value computed on the line above.
        r5m = 1000 / Psi_m_dtr / uh

    End Sub

    ''' <summary>
    ''' Adds today's intercepted water prei to the canopy store water_on_tree and evaporates from
    ''' it. The evaporation flux is a Penman-type flux built from available shortwave energy and the
    ''' vapour deficit. When the store is not positive, e_plant_surface and time_to_dry keep
    ''' whatever the caller passed.
    ''' </summary>
    Public Sub evplant(epd As Single, ByRef e_plant_surface As Single, ByRef time_to_dry As Single)

        Dim solrad_a As Single
        Dim sw_m2 As Single


        solrad_a = 0.56 + 8.4 * (solrad / rext - 0.2)

        ' Dividing MJ m-2 per day by 0.0864 gives mean W m-2. A negative result is clamped to 0 on
        ' the next line.
        sw_m2 = (0.8 * solrad - solrad_a) / 0.0864 * qd
        sw_m2 = max(0, sw_m2)

        water_on_tree = water_on_tree + prei
        If water_on_tree > 0 Then

            Dim lamda As Single
            Dim tmed As Single
            Dim ea As Single
            Dim delta_t As Single

            ' Energy in J m-2 needed to evaporate the store. The store is in mm, which equals kg
            ' m-2, and 2.45·10^6 J/kg is the latent heat of vaporisation.
            lamda = water_on_tree * 2.45 * 10 ^ 6

            tmed = 0.5 * tmax + 0.5 * tmin
            ' A negative deficit, which happens when emedio exceeds saturation at tmed, is
            ' replaced by 0.1 so that the flux keeps a vapour-deficit term.
            ea = es(tmed) - emedio
            If ea < 0 Then
                ea = 0.1
            End If
            ' Flux in W m-2. 0.067 is the psychrometric constant in kPa/K, matching delta(tmed) in
            ' kPa/K.
            delta_t = (delta(tmed) * sw_m2 + 1200 * ea * ga_day) / (delta(tmed) + 0.067)
            ' Hours needed to dry the canopy, capped at one day. Example: a 1 mm store with
            ' delta_t = 100 needs 6.8 h. With delta_t = 20 it would need 34 h, so the value is
            ' capped at 24.
            time_to_dry = min(lamda / delta_t / 3600, 24)
            ' Without the cap this equals water_on_tree and the store empties. With the cap, at
            ' delta_t = 20, only 24·20·3600/2.45·10^6 ≈ 0.71 mm evaporates and 0.29 mm carries
            ' over to the next call.
            e_plant_surface = time_to_dry * delta_t * 3600.0 / (2.45 * 10 ^ 6)

            water_on_tree = max(water_on_tree - e_plant_surface, 0)

        End If

    End Sub

    ''' <summary>
    ''' Reads the irrigation plan settings and marks in i_code_irrig(1..365) the days of year inside
    ''' the irrigation season.
    ''' </summary>
    Public Sub read_irrig_plan()

        Dim key As String
        Dim value As String
        Dim txtline As String()

        ' Lee coentenido del archivo de riegos
        Dim input_irrig_plan As String() = IO.File.ReadAllLines(work_dir_complete & "\input_irrig_plan.txt")

        ' lee contenido del archivo
        Dim i_input_irrig_plan As Integer
        ' Each line needs a comma. A blank or comma-less line throws when field 1 is indexed. A
        ' non-numeric value becomes 0 through Val.
        For i_input_irrig_plan = 0 To input_irrig_plan.Length - 1
            txtline = input_irrig_plan(i_input_irrig_plan).Split(",")
            key = Trim(txtline(0))
            value = Trim(txtline(1))
            irrig_plan_data.Add(key, value)
        Next

        ' cargar variables planificacion riego
        ' Val reads the dot decimal whatever the culture.
        i_start_irrig = Val(irrig_plan_data("i_start_irrig"))
        i_end_irrig = Val(irrig_plan_data("i_end_irrig"))
        irrig_int = Val(irrig_plan_data("irrig_int"))
        n_duration = Val(irrig_plan_data("n_duration"))
        i_option_sched = Val(irrig_plan_data("i_option_sched"))
        frac_supply = Val(irrig_plan_data("frac_supply"))
        fixed_depth = Val(irrig_plan_data("fixed_depth"))
        frac_area_wet = Val(irrig_plan_data("frac_area_wet"))

        Dim i As Integer
        ' Clears every day first, so only the season set below is flagged.
        For i = 1 To 365
            i_code_irrig(i) = 0
        Next

        ' case start_irri before end irrig
        If i_start_irrig < i_end_irrig Then
            ' Ordinary season inside one year, for example days 100 to 250 inclusive.
            For i = i_start_irrig To i_end_irrig
                i_code_irrig(i) = 1
            Next

            ' case year continuity: start irrig from 1 to end
        Else

            ' Season wrapping the year end: start 300 and end 60 flag days 300–365 and 1–60. Equal
            ' start and end also land here and flag all 365 days.
            For i = i_start_irrig To 365
                i_code_irrig(i) = 1
            Next
            For i = 1 To i_end_irrig
                i_code_irrig(i) = 1
            Next

        End If

    End Sub

    ''' <summary>
    ''' Loads dated irrigation events. Each line is date,depth,wet fraction, and both dictionaries
    ''' are keyed by the date text exactly as written, untrimmed.
    ''' </summary>
    Public Sub read_irrig_program()

        Dim i As Integer
        Dim txtline As String()
        Dim sfecha_rieg As String
        Dim sprofund_rieg As String
        Dim sfwet_rieg As String

        ' Relative to work_dir_complete, like the other orchard-specific inputs. The species and
        ' cultivar files below are opened relative to the current directory instead.
        Dim input_irrig_program As String() = IO.File.ReadAllLines(work_dir_complete & "\input_irrig_program.txt")

        For i = 0 To input_irrig_program.Length - 1
            txtline = input_irrig_program(i).Split(",")
            sfecha_rieg = txtline(0)
            sprofund_rieg = Val(txtline(1))
            sfwet_rieg = Val(txtline(2))

            irrig_depth.Add(sfecha_rieg, sprofund_rieg)
            irrig_fwet.Add(sfecha_rieg, sfwet_rieg)
            ' Takes frac_wet_prog from the entry at index 1, the second line of the file.
            If i = 1 Then frac_wet_prog = Val(irrig_fwet(sfecha_rieg))

        Next

    End Sub

    ''' <summary>
    ''' Runs once per day. It accumulates the water deficit since the last irrigation and returns
    ''' today's depth in riego: 0 on days without irrigation.
    ''' </summary>
    Public Sub sched_irrig()


        ' Daily deficit is tree transpiration plus soil evaporation on the wetted fraction, minus
        ' rain reaching the soil. The clamp below stops a rainy day from leaving credit for later
        ' days.
        sum_et_last_irrig = sum_et_last_irrig + ep_tree_max + es_act(2) * frac_area_wet - precip_soil

        If sum_et_last_irrig < 0 Then
            sum_et_last_irrig = 0
        End If
        n_last_irrig = n_last_irrig + 1

        riego = 0
        ' Irrigation starts once irrig_int calls have passed since the last start; with irrig_int
        ' ≤ 1 it starts on every call.
        If n_last_irrig >= irrig_int Then

            If i_option_sched = 1 Then
                ' Option 1 replaces the deficit in n_duration equal daily doses scaled by
                ' frac_supply, so n_duration must be at least 1. Example: deficit 20 mm,
                ' n_duration 2, frac_supply 0.8 gives 8 mm today and 8 mm tomorrow.
                amount = sum_et_last_irrig / n_duration * frac_supply
            Else
                amount = fixed_depth
            End If
            sum_et_last_irrig = 0
            n_last_irrig = 0
            ' The first dose is given today, so n_duration − 1 days remain. Those days fall in the
            ' Else branch below and reuse amount.
            nfalta = n_duration - 1
            riego = amount


        Else
            ' Repeats the stored dose while days remain. The deficit restarted at zero on the
            ' first dose and keeps accumulating meanwhile.
            If nfalta > 0 Then
                riego = amount
                nfalta = nfalta - 1
            End If
        End If


    End Sub

    ''' <summary>
    ''' Loads maintenance-respiration parameters for the species: reference rate and beta per organ,
    ''' plus dry-matter-to-glucose ratios. The file is common_parameters\&lt;species&gt;, shared by
    ''' all cultivars.
    ''' </summary>
    Public Sub read_parameters_tree_respiration()

        ' variable declaration
        Dim key As String
        Dim value As String
        Dim respiration_parameters As String()
        Dim input_parameters_tree_respiration As String()


        'carga los parametros de la respiracion
        input_parameters_tree_respiration = IO.File.ReadAllLines("common_parameters\" & name_species & "\input_parameters_tree_respiration.txt")
        Dim i_respiration_parameters As Integer
        For i_respiration_parameters = 0 To input_parameters_tree_respiration.Length - 1
            respiration_parameters = input_parameters_tree_respiration(i_respiration_parameters).Split(",")
            key = Trim(respiration_parameters(0))
            value = Trim(respiration_parameters(1))
            respiration_data.Add(key, value)
        Next

        ' Val returns 0 for a non-numeric value. A key absent from the file fails at this lookup.
        r_ref_leaf = Val(respiration_data("r_ref_leaf"))
        beta_leaf = Val(respiration_data("beta_leaf"))
        r_ref_fine_root = Val(respiration_data("r_ref_fine_root"))
        beta_fine_root = Val(respiration_data("beta_fine_root"))
        r_ref_stem = Val(respiration_data("r_ref_stem"))
        beta_stem = Val(respiration_data("beta_stem"))
        r_ref_branch = Val(respiration_data("r_ref_branch"))
        beta_branch = Val(respiration_data("beta_branch"))
        r_ref_fruit = Val(respiration_data("r_ref_fruit"))
        beta_fruit = Val(respiration_data("beta_fruit"))
        ratio_dm_gl_fruit = Val(respiration_data("ratio_dm_gl_fruit"))
        ratio_dm_gl_stem = Val(respiration_data("ratio_dm_gl_stem"))
        ratio_dm_gl_leaf = Val(respiration_data("ratio_dm_gl_leaf"))
        ratio_dm_gl_fine_root = Val(respiration_data("ratio_dm_gl_fine_root"))
        ratio_dm_gl_branch = Val(respiration_data("ratio_dm_gl_branch"))

    End Sub

    ''' <summary>
    ''' Loads the per-organ partition fractions for the cultivar from
    ''' cultivar_parameters\&lt;species&gt;\&lt;cultivar&gt;.
    ''' </summary>
    Public Sub read_parameters_partition()

        'load parameters partition herbaceous
        Dim key As String
        Dim value As String
        Dim partition_parameters As String()
        Dim input_parameters_partition As String() = IO.File.ReadAllLines("cultivar_parameters\" & name_species & "\" & cultivar_name & "\input_parameters_partition.txt")
        Dim i_partition_parameters As Integer
        For i_partition_parameters = 0 To input_parameters_partition.Length - 1
            partition_parameters = input_parameters_partition(i_partition_parameters).Split(",")
            key = Trim(partition_parameters(0))
            value = Trim(partition_parameters(1))
            partition_data.Add(key, value)
        Next
        pc_g_fruit_med = Val(partition_data("pc_g_fruit_med"))
        pc_g_leaf = Val(partition_data("pc_g_leaf"))
        pc_g_fine_root = Val(partition_data("pc_g_fine_root"))
        pc_g_stem = Val(partition_data("pc_g_stem"))
        pc_g_root = Val(partition_data("pc_g_root"))
        pc_g_branch = Val(partition_data("pc_g_branch"))
    End Sub

    ''' <summary>
    ''' Loads pollination level and the temperature, wind, humidity and cloud thresholds from the
    ''' orchard's working directory.
    ''' </summary>
    Public Sub read_parameters_pollinator()

        'variables declaration
        Dim key As String
        Dim value As String
        Dim pollinator_parameters As String()
        Dim input_parameters_pollinator As String()


        ' carga los parametros de polinizacion y su influencia en el cuajado y la produccion de frutos
        input_parameters_pollinator = IO.File.ReadAllLines(work_dir_complete & "\input_parameters_pollinator.txt")
        Dim i_pollinator_parameters As Integer
        For i_pollinator_parameters = 0 To input_parameters_pollinator.Length - 1
            pollinator_parameters = input_parameters_pollinator(i_pollinator_parameters).Split(",")
            key = Trim(pollinator_parameters(0))
            value = Trim(pollinator_parameters(1))
            pollinator_data.Add(key, value)
        Next
        percent_pollination_level = Val(pollinator_data("percent_pollination_level"))
        t1_pollen = Val(pollinator_data("t1_pollen"))
        t2_pollen = Val(pollinator_data("t2_pollen"))
        t3_pollen = Val(pollinator_data("t3_pollen"))
        t4_pollen = Val(pollinator_data("t4_pollen"))
        wind_pollen = Val(pollinator_data("wind_pollen"))
        RH_high_pollen = Val(pollinator_data("RH_high_pollen"))
        RH_low_pollen = Val(pollinator_data("RH_low_pollen"))
        cloud_pollen = Val(pollinator_data("cloud_pollen"))

    End Sub

    ''' <summary>
    ''' Loads fruit and yield parameters for the cultivar. Which keys are required depends on the
    ''' species branch below.
    ''' </summary>
    Public Sub read_parameters_yield()

        ' variable declaration
        Dim key As String
        Dim value As String
        Dim yield_parameters As String()
        Dim input_parameters_yield As String()

        'carga los parametros de granos
        input_parameters_yield = IO.File.ReadAllLines("cultivar_parameters\" & name_species & "\" & cultivar_name & "\input_parameters_yield.txt")
        Dim i_yield_parameters As Integer
        For i_yield_parameters = 0 To input_parameters_yield.Length - 1
            yield_parameters = input_parameters_yield(i_yield_parameters).Split(",")
            key = Trim(yield_parameters(0))
            value = Trim(yield_parameters(1))
            yield_data.Add(key, value)
        Next

        fraction_c_fruit_max = Val(yield_data("fraction_c_fruit_max"))
        hi_max = Val(yield_data("hi_max"))
        age_start_flowering = Val(yield_data("age_start_flowering"))
        fruit_growth_rate_max = Val(yield_data("fruit_growth_rate_max"))
        ratio_dry_fresh = Val(yield_data("ratio_dry_fresh"))

        ' The comparison is exact and case-sensitive. Any name other than "olive" takes the second
        ' branch and needs its five keys instead.
        If name_species = "olive" Then
            ratio_oil_dry = Val(yield_data("ratio_oil_dry"))
            ratio_flowers_nodes = Val(yield_data("ratio_flowers_nodes"))
            ratio_fruits_flowers = Val(yield_data("ratio_fruits_flowers"))
        Else
            ratio_kernel_dry = Val(yield_data("ratio_kernel_dry"))
            ratio_flowers_lai = Val(yield_data("ratio_flowers_lai"))
            pollen_fraction = Val(yield_data("pollen_fraction"))
            fraction_drop = Val(yield_data("fraction_drop"))
            single_fruit_mass = Val(yield_data("single_fruit_mass"))
        End If

    End Sub

    ''' <summary>
    ''' Loads leaf, radiation-use, conductance and root parameters for the cultivar. sla and lad_max
    ''' set here are used by the initial-tree readers, so this reader must run before them.
    ''' </summary>
    Public Sub read_parameters_tree_growth()

        ' variable declaration
        Dim key As String
        Dim value As String
        Dim tree_growth_parameters As String()
        Dim input_parameters_tree_growth As String()


        ' carga los parametros de crecimiento para cada frutal
        input_parameters_tree_growth = IO.File.ReadAllLines("cultivar_parameters\" & name_species & "\" & cultivar_name & "\input_parameters_tree_growth.txt")
        Dim i_tree_growth_parameters As Integer
        For i_tree_growth_parameters = 0 To input_parameters_tree_growth.Length - 1
            tree_growth_parameters = input_parameters_tree_growth(i_tree_growth_parameters).Split(",")
            key = Trim(tree_growth_parameters(0))
            value = Trim(tree_growth_parameters(1))

            tree_growth_data.Add(key, value)
        Next

        sla = Val(tree_growth_data("sla"))
        area_single_leaf = Val(tree_growth_data("area_single_leaf"))
        ' The file key for nlss is "nws", and g00 below comes from "g0". The keys must be spelled
        ' that way in the file.
        nlss = Val(tree_growth_data("nws"))
        nbs = Val(tree_growth_data("nbs"))
        lad_max = Val(tree_growth_data("lad_max"))
        rue_veg = Val(tree_growth_data("rue_veg"))
        ' The keys include the parentheses literally, for example "t_card_rue(1)".
        t_card_rue(1) = Val(tree_growth_data("t_card_rue(1)"))
        t_card_rue(2) = Val(tree_growth_data("t_card_rue(2)"))
        t_card_rue(3) = Val(tree_growth_data("t_card_rue(3)"))
        t_card_rue(4) = Val(tree_growth_data("t_card_rue(4)"))
        g00 = Val(tree_growth_data("g0"))
        g90 = Val(tree_growth_data("g90"))
        specific_root_length = Val(tree_growth_data("specific_root_length"))
        coef_exp_root = Val(tree_growth_data("coef_exp_root"))
        root_depth_per_gdd = Val(tree_growth_data("root_depth_per_gdd"))


    End Sub

    ''' <summary>
    ''' Loads chilling, thermal-time thresholds for phenological stages, base temperature and leaf
    ''' timing for the cultivar.
    ''' </summary>
    Public Sub read_parameters_tree_phenology()

        'variable declaration
        Dim key As String
        Dim value As String
        Dim phenology_parameters As String()
        Dim input_parameters_tree_phenology As String()

        ' carga los parametros fenologia
        input_parameters_tree_phenology = IO.File.ReadAllLines("cultivar_parameters\" & name_species & "\" & cultivar_name & "\input_parameters_tree_phenology.txt")
        Dim i_phenology_parameters As Integer
        For i_phenology_parameters = 0 To input_parameters_tree_phenology.Length - 1
            phenology_parameters = input_parameters_tree_phenology(i_phenology_parameters).Split(",")
            key = Trim(phenology_parameters(0))
            value = Trim(phenology_parameters(1))

            phenology_data.Add(key, value)
        Next
        cp_required = Val(phenology_data("cp_required"))
        tt_budbreak = Val(phenology_data("tt_budbreak"))
        tt_flower_start = Val(phenology_data("tt_flower_start"))
        tt_flower_end = Val(phenology_data("tt_flower_end"))
        tt_fruit_start = Val(phenology_data("tt_fruit_start"))
        tt_fruit_end = Val(phenology_data("tt_fruit_end"))
        t_base = Val(phenology_data("t_base"))

        tt_start_leaf = Val(phenology_data("tt_start_leaf"))
        tt_end_leaf = Val(phenology_data("tt_end_leaf"))
        tt_leaf_aging = Val(phenology_data("tt_leaf_aging"))

        sum_n_hours_below_threshold = Val(phenology_data("sum_n_hours_below_threshold"))

    End Sub

    ''' <summary>
    ''' Loads the Farquhar-type photosynthesis and stomatal parameters for the species from
    ''' input_parameters_tree_farq.txt in common_parameters.
    ''' </summary>
    Public Sub read_parameters_farq()

        'variable definition
        Dim key As String
        Dim value As String
        Dim farq_parameters As String()
        Dim input_parameters_farq As String()

        'carga los parametros de FAR
        input_parameters_farq = IO.File.ReadAllLines("common_parameters\" & name_species & "\input_parameters_tree_farq.txt")
        Dim i_farq_parameters As Integer
        For i_farq_parameters = 0 To input_parameters_farq.Length - 1
            farq_parameters = input_parameters_farq(i_farq_parameters).Split(",")
            key = Trim(farq_parameters(0))
            value = Trim(farq_parameters(1))
            farq_data.Add(key, value)
        Next
        teta_f = Val(farq_data("teta_f"))
        alfa_f = Val(farq_data("alfa_f"))
        ckc_f = Val(farq_data("ckc_f"))
        delhkc_f = Val(farq_data("delhkc_f"))
        cko_f = Val(farq_data("cko_f"))
        delhko_f = Val(farq_data("delhko_f"))
        ctes_f = Val(farq_data("ctes_f"))
        delhtes_f = Val(farq_data("delhtes_f"))
        cvcx_f = Val(farq_data("cvcx_f"))
        delhvcx_f = Val(farq_data("delhvcx_f"))
        cjx_f = Val(farq_data("cjx_f"))
        delhjx_f = Val(farq_data("delhjx_f"))
        crd_f = Val(farq_data("crd_f"))
        delhrd_f = Val(farq_data("delhrd_f"))
        d0_f = Val(farq_data("d0_f"))
        gs0_f = Val(farq_data("gs0_f"))
        m_f = Val(farq_data("m_f"))
        rm_f = Val(farq_data("rm_f"))

    End Sub

    ''' <summary>
    ''' Olive variant of the initial state: reads the tree file, builds crown geometry and lai, then
    ''' spreads stem, branch and coarse-root mass over recent growth years. age must be at least 1,
    ''' because several masses are divided by it.
    ''' </summary>
    Public Sub read_tree_initial_olive()


        'variables declaration
        Dim i As Integer
        Dim aux_volume, wbranch_year, r_c As Single

        Dim key As String
        Dim value As String
        Dim initial_state_array As String()
        Dim input_tree_initial As String()

        Dim age_1 As Integer
        Dim age_2 As Integer
        Dim age_3 As Integer
        Dim age_4 As Integer
        Dim age_5 As Integer

        ' Load the file with the initial species parameters     
        input_tree_initial = IO.File.ReadAllLines(work_dir_complete & "\input_tree_initial.txt")

        ' Cargar parametros en la variable work_data
        Dim i_initial_state_array As Integer
        ' The dictionary is filled once per call, so this reader and read_tree_initial draw from
        ' the same tree_initial_data.
        For i_initial_state_array = 0 To input_tree_initial.Length - 1
            initial_state_array = input_tree_initial(i_initial_state_array).Split(",")
            key = Trim(initial_state_array(0))
            value = Trim(initial_state_array(1))
            tree_initial_data.Add(key, value)
        Next

        ' load parameters PLANT
        gc_tree = Val(tree_initial_data("gc_tree"))
        h_plants = Val(tree_initial_data("h_plants"))
        ratio_rzrx = Val(tree_initial_data("ratio_rzrx"))
        lad = Val(tree_initial_data("lad"))
        wleaf = Val(tree_initial_data("wleaf"))
        wcroots = Val(tree_initial_data("wcroots"))
        wstem = Val(tree_initial_data("wstem"))
        wbranch = Val(tree_initial_data("wbranch"))
        age = Val(tree_initial_data("age"))
        wfruit = Val(tree_initial_data("wfruit"))
        f_stage = Val(tree_initial_data("f_stage"))
        v_stage = Val(tree_initial_data("v_stage"))

        If orchard_type = "spheroid" Then
            ' Ground cover gc_tree is the crown's projected circle as a share of the ddx·ddy plot.
            ' Example: gc 0.5, ddx 6, ddy 4 gives area 12 and rx ≈ 1.95.
            rx = Math.Sqrt(gc_tree * ddx * ddy / pi)
            ry = rx
            rz = ratio_rzrx * rx
            tree_volume = (4 / 3) * pi * rx ^ 2 * rz
            ' r_c is the radius of a sphere with the crown's volume.
            r_c = (3 * tree_volume / 4 / pi) ^ (1 / 3)
        Else    'cuboid
            ' Hedgerow crown: width gc_tree·ddx, running the full row length ddy.
            rz = ratio_rzrx * gc_tree * ddx / 2
            rx = gc_tree * ddx / 2
            ry = ddy / 2
            tree_volume = 2 * rz * 2 * rx * ddy  ' gc form factor
            ' Half the side of a cube of equal volume, used as the characteristic size in
            ' coef_lad_rz.
            r_c = 0.5 * tree_volume ^ (1 / 3)
        End If
        coef_lad_rz = lad * r_c
        ' Height of the bare trunk below the crown.
        h_void = h_plants - 2 * rz
        aux_volume = tree_volume * lad
        ' Leaf area per ground area. Example cuboid: gc 0.5, ddx 4, ddy 2, ratio_rzrx 1.5 gives rx
        ' 1, rz 1.5, volume 12, and with lad 1, lai = 12/8 = 1.5.
        lai = aux_volume / (ddx * ddy)
        lai_static = lai
        ' Leaf mass follows from lai, and sla must already be loaded. The wleaf value read from
        ' the file is replaced here.
        wleaf = lai / sla
        age_start = age
        If wbranch = 0 Then
            wbranch = 50 * age_start
        End If
        ' Stem mass is always 10 % of branch mass, whatever the file gives for wstem.
        wstem = 0.1 * wbranch
        If wcroots = 0 Then  ' convertir a raiz
            wcroots = 0.4 * wbranch
        End If
        ' Initial glucose reserve is 20 % of woody and leaf mass here, against 25 % in
        ' read_tree_initial.
        c_reserve_gluc = 0.2 * (wleaf + wstem + wbranch + wcroots)
        v_per_area = tree_volume / (ddx * ddy)

        ' Stem mass is split evenly over at most the last 3 years.
        If age > 3 Then
            age_1 = 3
        Else
            age_1 = age
        End If
        For i = 1 To age_1
            gro_stem(i) = wstem / age_1
        Next

        If age > 3 Then
            age_2 = 3
            age_3 = age - 3
        Else
            age_2 = age
            age_3 = 0
        End If

        If age > 4 Then
            age_4 = 4
            age_5 = age - 4
        Else
            age_4 = age
            age_5 = 0
        End If

        ' Only the last three years of branch growth stay active. Example age 10: active is
        ' 0.3·wbranch, gro_branch(2..4) each get 0.1·wbranch, and 0.7·wbranch is dead.
        wbranch_active = wbranch * age_2 / age
        wbranch_dead = wbranch - wbranch_active
        gro_branch(1) = 0
        For i = 2 To age_2 + 1
            gro_branch(i) = wbranch_active / age_2
        Next

        For i = 1 To age_3
            wbranch_year = wbranch / age
        Next

        ' Each of the last four years gets wcroots/age, so at age 10, gro_croots(2..5) hold
        ' 0.1·wcroots each and 0.4·wcroots is active.
        gro_croots(1) = 0
        For i = 2 To age_4 + 1
            gro_croots(i) = wcroots * age_4 / age / age_4
        Next

        wcroots_active = wcroots * age_4 / age
        wcroots_dead = wcroots - wcroots_active

        age_start = age
    End Sub

    ''' <summary>
    ''' General-species initial state: same geometry and biomass steps as the olive reader, but only
    ''' the most recent year is kept active once the tree passes the age thresholds. It also sets
    ''' lai_max_prev_0. age must be at least 1.
    ''' </summary>
    Public Sub read_tree_initial()


        Dim key As String
        Dim value As String
        Dim initial_state_array As String()
        Dim input_tree_initial As String()
        Dim rz_crown As Single
        Dim aux_volume As Single
        Dim wbranch_year As Single
        Dim i As Integer
        Dim age_1 As Integer
        Dim age_2 As Integer
        Dim age_3 As Integer
        Dim age_4 As Integer
        Dim age_5 As Integer

        ' Load the file with the initial species parameters     
        input_tree_initial = IO.File.ReadAllLines(work_dir_complete & "\input_tree_initial.txt")

        ' Cargar parametros en la variable work_data
        Dim i_initial_state_array As Integer
        For i_initial_state_array = 0 To input_tree_initial.Length - 1
            initial_state_array = input_tree_initial(i_initial_state_array).Split(",")
            key = Trim(initial_state_array(0))
            value = Trim(initial_state_array(1))
            tree_initial_data.Add(key, value)
        Next

        ' load parameters PLANT
        gc_tree = Val(tree_initial_data("gc_tree"))
        h_plants = Val(tree_initial_data("h_plants"))
        ratio_rzrx = Val(tree_initial_data("ratio_rzrx"))
        lad = Val(tree_initial_data("lad"))
        wcroots = Val(tree_initial_data("wcroots"))
        wstem = Val(tree_initial_data("wstem"))
        wbranch = Val(tree_initial_data("wbranch"))
        f_stage = Val(tree_initial_data("f_stage"))
        v_stage = Val(tree_initial_data("v_stage"))
        age = Val(tree_initial_data("age"))
        wfruit = Val(tree_initial_data("wfruit"))

        ' The crown half-height stays in the local rz_crown. Radii follow the same ground-cover
        ' rules as in the olive reader.
        If orchard_type = "spheroid" Then
            rx = Math.Sqrt(gc_tree * ddx * ddy / pi)
            rz_crown = ratio_rzrx * rx
            tree_volume = (4 / 3) * pi * rx ^ 2 * rz_crown
        Else    'cuboid
            rz_crown = ratio_rzrx * gc_tree * ddx / 2
            rx = gc_tree * ddx / 2
            tree_volume = 2 * rz_crown * 2 * rx * ddy  ' gc form factor
        End If
        h_void = h_plants - 2 * rz_crown
        aux_volume = tree_volume * lad
        lai = aux_volume / (ddx * ddy)
        lai_static = lai

        wleaf = lai / sla

        '************** stem and branch
        age_start = age
        ' wbranch = 0 in the file also triggers 50·age.
        If wbranch = 0 Or i_option_dynamic = 0 Then
            ' With i_option_dynamic = 0 this default is always used.
            wbranch = 50 * age_start
        End If

        wstem = 0.1 * wbranch

        '****** C content of cord wood or 60 % ??? for standing trees
        If wcroots = 0 Then  ' convertir a raiz
            wcroots = 0.4 * wbranch
        End If

        ' Reserve is 25 % of leaf, stem, branch and coarse-root mass.
        c_reserve_gluc = 0.25 * (wleaf + wstem + wbranch + wcroots)

        ' initial values of v_per_area, age, gro  and condition
        v_per_area = tree_volume / (ddx * ddy)
        ' gro_stem initial values
        If age > 1 Then
            ' From age 2 on, all stem mass goes into gro_stem(1).
            age_1 = 1
        Else
            age_1 = age
        End If
        For i = 1 To age_1
            gro_stem(i) = wstem / age_1
        Next

        ' gro_branch initial values
        If age > 3 Then
            ' Up to age 3 every year stays active, for example age 3 puts wbranch/3 in each of
            ' gro_branch(2..4). From age 4 only one year does, for example age 4 leaves wbranch/4
            ' in gro_branch(2).
            age_2 = 1
            age_3 = age - 1
        Else
            age_2 = age
            age_3 = 0
        End If

        ' gro_root initial values
        If age > 4 Then
            ' Same rule for roots with a threshold of 4. Example: age 6 gives wcroots_active =
            ' wcroots / 6, all in gro_croots(2).
            age_4 = 1
            age_5 = age - 1
        Else
            age_4 = age
            age_5 = 0
        End If

        ' With age_2 = age the whole branch mass is active and wbranch_dead is 0.
        wbranch_active = wbranch * age_2 / age
        wbranch_dead = wbranch - wbranch_active
        gro_branch(1) = 0
        For i = 2 To age_2 + 1
            gro_branch(i) = wbranch_active / age_2
        Next

        For i = 1 To age_3
            wbranch_year = wbranch / age
        Next

        gro_croots(1) = 0
        For i = 2 To age_4 + 1
            gro_croots(i) = wcroots * age_4 / age / age_4
        Next

        wcroots_active = wcroots * age_4 / age
        wcroots_dead = wcroots - wcroots_active

        age_start = age

        ' Starting maximum lai from crown volume per ground area and the cultivar's lad_max, so
        ' read_parameters_tree_growth must already have run.
        lai_max_prev_0 = v_per_area * lad_max

    End Sub

End Module
